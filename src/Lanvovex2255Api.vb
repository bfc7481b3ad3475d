''' <summary>
''' Declares the Visual Basic side of a native capture library's interface: integer codes for color,
''' scaling, video format and frame decimation, structure layouts passed to or filled by the
''' library, and Declare bindings to s2255.dll plus a few kernel32 and gdi32 calls. A device handle
''' comes back through S2255_DeviceOpen's ByRef hdev and is the first argument of the other device
''' calls, with S2255_DeviceClose taking only that handle. MODE2255 goes by reference to
''' S2255_SetMode and S2255_GetImageSize, while BITMAPINFO is filled by the library and can then be
''' handed to SetDIBitsToDevice with the pixel bytes. The module holds constants and layouts only
''' and keeps no state.
''' </summary>
Module Lanvovex2255Api


#Region " Color Formats "
    ''' <summary>
    ''' Color codes sit in the low byte that MASK_COLOR selects; for example DEF_COLOR (&amp;H3203)
    ''' And MASK_COLOR gives &amp;H03, which is COLOR_RGB.
    ''' </summary>
    Public Const COLOR_YUVPK = &H2
    Public Const COLOR_RGB = &H3
    Public Const COLOR_Y8 = &H4
    Public Const COLOR_JPG = &H5
    Public Const COLOR_UYVY = &H20
    ''' <summary>
    ''' MASK_JPG_QUALITY has the same value as MASK_COLOR, &amp;HFF, so both pick out the low byte;
    ''' the L suffix makes these two constants Long while the codes above are Integer.
    ''' </summary>
    Public Const MASK_COLOR = &HFFL
    Public Const MASK_JPG_QUALITY = &HFFL
#End Region


#Region " Frame Rate Decimator "
    ''' <summary>
    ''' Each decimator constant equals the number in its name, and there is no value for 4.
    ''' </summary>
    Public Const FDEC_1 = &H1
    Public Const FDEC_2 = &H2
    Public Const FDEC_3 = &H3
    Public Const FDEC_5 = &H5
#End Region


    ''' <summary>
    ''' A single Int32 field, so FRAME is four bytes and BUFFER2255 holds its 64 entries inline;
    ''' S2255_vbnetonly_copy_buf takes one of them by reference.
    ''' </summary>
    Public Structure FRAME
        Dim pdata As Int32
    End Structure

    ''' <summary>
    ''' Fields are laid out in declaration order: dwFrames, then 64 FRAME slots, then 64 IntPtr
    ''' slots, matching BUFFER_SIZE (&amp;H40 = 64). In a 32-bit process that is 4 + 64*4 + 64*4 =
    ''' 516 bytes.
    ''' </summary>
    Public Structure BUFFER2255
        Dim dwFrames As Int32
        Dim frame1 As FRAME
        Dim frame2 As FRAME
        Dim frame3 As FRAME
        Dim frame4 As FRAME
        Dim frame5 As FRAME
        Dim frame6 As FRAME
        Dim frame7 As FRAME
        Dim frame8 As FRAME
        Dim frame9 As FRAME
        Dim frame10 As FRAME
        Dim frame11 As FRAME
        Dim frame12 As FRAME
        Dim frame13 As FRAME
        Dim frame14 As FRAME
        Dim frame15 As FRAME
        Dim frame16 As FRAME
        Dim frame17 As FRAME
        Dim frame18 As FRAME
        Dim frame19 As FRAME
        Dim frame20 As FRAME
        Dim frame21 As FRAME
        Dim frame22 As FRAME
        Dim frame23 As FRAME
        Dim frame24 As FRAME
        Dim frame25 As FRAME
        Dim frame26 As FRAME
        Dim frame27 As FRAME
        Dim frame28 As FRAME
        Dim frame29 As FRAME
        Dim frame30 As FRAME
        Dim frame31 As FRAME
        Dim frame32 As FRAME
        Dim frame33 As FRAME
        Dim frame34 As FRAME
        Dim frame35 As FRAME
        Dim frame36 As FRAME
        Dim frame37 As FRAME
        Dim frame38 As FRAME
        Dim frame39 As FRAME
        Dim frame40 As FRAME
        Dim frame41 As FRAME
        Dim frame42 As FRAME
        Dim frame43 As FRAME
        Dim frame44 As FRAME
        Dim frame45 As FRAME
        Dim frame46 As FRAME
        Dim frame47 As FRAME
        Dim frame48 As FRAME
        Dim frame49 As FRAME
        Dim frame50 As FRAME
        Dim frame51 As FRAME
        Dim frame52 As FRAME
        Dim frame53 As FRAME
        Dim frame54 As FRAME
        Dim frame55 As FRAME
        Dim frame56 As FRAME
        Dim frame57 As FRAME
        Dim frame58 As FRAME
        Dim frame59 As FRAME
        Dim frame60 As FRAME
        Dim frame61 As FRAME
        Dim frame62 As FRAME
        Dim frame63 As FRAME
        Dim frame64 As FRAME

        ''' <summary>
        ''' The lpbmi slots are IntPtr, pointer-sized, and an entry here has the type of the lpbmi
        ''' parameter of S2255_vbnetonly_copy_buf.
        ''' </summary>
        Dim lpbmi1 As IntPtr
        Dim lpbmi2 As IntPtr
        Dim lpbmi3 As IntPtr
        Dim lpbmi4 As IntPtr
        Dim lpbmi5 As IntPtr
        Dim lpbmi6 As IntPtr
        Dim lpbmi7 As IntPtr
        Dim lpbmi8 As IntPtr
        Dim lpbmi9 As IntPtr
        Dim lpbmi10 As IntPtr
        Dim lpbmi11 As IntPtr
        Dim lpbmi12 As IntPtr
        Dim lpbmi13 As IntPtr
        Dim lpbmi14 As IntPtr
        Dim lpbmi15 As IntPtr
        Dim lpbmi16 As IntPtr
        Dim lpbmi17 As IntPtr
        Dim lpbmi18 As IntPtr
        Dim lpbmi19 As IntPtr
        Dim lpbmi20 As IntPtr
        Dim lpbmi21 As IntPtr
        Dim lpbmi22 As IntPtr
        Dim lpbmi23 As IntPtr
        Dim lpbmi24 As IntPtr
        Dim lpbmi25 As IntPtr
        Dim lpbmi26 As IntPtr
        Dim lpbmi27 As IntPtr
        Dim lpbmi28 As IntPtr
        Dim lpbmi29 As IntPtr
        Dim lpbmi30 As IntPtr
        Dim lpbmi31 As IntPtr
        Dim lpbmi32 As IntPtr
        Dim lpbmi33 As IntPtr
        Dim lpbmi34 As IntPtr
        Dim lpbmi35 As IntPtr
        Dim lpbmi36 As IntPtr
        Dim lpbmi37 As IntPtr
        Dim lpbmi38 As IntPtr
        Dim lpbmi39 As IntPtr
        Dim lpbmi40 As IntPtr
        Dim lpbmi41 As IntPtr
        Dim lpbmi42 As IntPtr
        Dim lpbmi43 As IntPtr
        Dim lpbmi44 As IntPtr
        Dim lpbmi45 As IntPtr
        Dim lpbmi46 As IntPtr
        Dim lpbmi47 As IntPtr
        Dim lpbmi48 As IntPtr
        Dim lpbmi49 As IntPtr
        Dim lpbmi50 As IntPtr
        Dim lpbmi51 As IntPtr
        Dim lpbmi52 As IntPtr
        Dim lpbmi53 As IntPtr
        Dim lpbmi54 As IntPtr
        Dim lpbmi55 As IntPtr
        Dim lpbmi56 As IntPtr
        Dim lpbmi57 As IntPtr
        Dim lpbmi58 As IntPtr
        Dim lpbmi59 As IntPtr
        Dim lpbmi60 As IntPtr
        Dim lpbmi61 As IntPtr
        Dim lpbmi62 As IntPtr
        Dim lpbmi63 As IntPtr
        Dim lpbmi64 As IntPtr
    End Structure


#Region " Bitmap Structures "
    ''' <summary>
    ''' Mirrors the Win32 layout of a header followed by one RGBQUAD; S2255_fill_bmi_vbhelper and
    ''' S2255_GrabFrame fill it by reference and SetDIBitsToDevice reads it.
    ''' </summary>
    Public Structure BITMAPINFO
        Dim bmiHeader As BITMAPINFOHEADER
        Dim bmiColors As RGBQUAD
    End Structure

    Public Structure RGBQUAD
        Dim rgbBlue As Byte
        Dim rgbGreen As Byte
        Dim rgbRed As Byte
        Dim rgbReserved As Byte
    End Structure

    ''' <summary>
    ''' Field sizes add up to 40 bytes (nine Int32 plus two Int16, 36 + 4), the size of a Win32
    ''' BITMAPINFOHEADER and the value its biSize field normally carries.
    ''' </summary>
    Public Structure BITMAPINFOHEADER
        Dim biSize As Int32
        Dim biWidth As Int32
        Dim biHeight As Int32
        Dim biPlanes As Int16
        Dim biBitCount As Int16
        Dim biCompression As Int32
        Dim biSizeImage As Int32
        Dim biXPelsPerMeter As Int32
        Dim biYPelsPerMeter As Int32
        Dim biClrUsed As Int32
        Dim biClrImportant As Int32
    End Structure
#End Region


    ''' <summary>
    ''' Nine Int32 fields, 36 bytes, passed by reference to S2255_SetMode together with a channel
    ''' number and to S2255_GetImageSize on its own.
    ''' </summary>
    Public Structure MODE2255
        Dim format As Int32
        Dim scaling As Int32
        Dim color As Int32
        Dim fdec As Int32
        Dim bright As Int32
        Dim contrast As Int32
        Dim saturation As Int32
        Dim hue As Int32
        Dim reserved As Int32
    End Structure


#Region " declaration for GPC "
    Public Declare Function S2255_DeviceOpen Lib "s2255.dll" Alias "_S2255_DeviceOpen@8" (ByVal board As Int32, ByRef hdev As Int32) As Int32
    Public Declare Function S2255_DeviceClose Lib "s2255.dll" Alias "_S2255_DeviceClose@4" (ByVal hdev As Int32) As Int32
    Public Declare Function S2255_SetMode Lib "s2255.dll" Alias "_S2255_SetMode@12" (ByVal hdev As Int32, ByVal chn As Int32, ByRef mode As MODE2255) As Int32
    Public Declare Function S2255_RegBuffer Lib "s2255.dll" Alias "_S2255_RegBuffer@16" (ByVal hdev As Int32, ByVal chn As Int32, ByVal pbuf As IntPtr, ByVal size As Int32) As Int32
    Public Declare Function S2255_DqBuf Lib "s2255.dll" Alias "_S2255_DqBuf@12" (ByVal hdev As Int32, ByVal chn As Int32, ByVal frmnum As Int32) As Int32
    ''' <summary>
    ''' phevent is written through the reference, and its Int32 type matches WaitForSingleObject's
    ''' hHandle, so it can be passed straight there.
    ''' </summary>
    Public Declare Function S2255_StartAcquire Lib "s2255.dll" Alias "_S2255_StartAcquire@12" (ByVal hdev As Int32, ByVal chn As Int32, ByRef phevent As Int32) As Int32
    Public Declare Function S2255_StopAcquire Lib "s2255.dll" Alias "_S2255_StopAcquire@8" (ByVal hdev As Int32, ByVal chn As Int32) As Int32
    Public Declare Function S2255_GetStatus Lib "s2255.dll" Alias "_S2255_GetStatus@4" (ByVal hdev As Int32) As Int32
    Public Declare Function S2255_GetImageSize Lib "s2255.dll" Alias "_S2255_GetImageSize@4" (ByRef mode As MODE2255) As Int32
    Public Declare Function S2255_fill_bmi_vbhelper Lib "s2255.dll" Alias "_S2255_fill_bmi_vbhelper@16" (ByVal hdev As Int32, ByRef lpbmi As BITMAPINFO, ByVal chn As Int32, ByVal frm As Int32) As Int32
    ''' <summary>
    ''' The byte array reaches the native side only as a pointer to its first element, which is why
    ''' its size is passed separately.
    ''' </summary>
    Public Declare Function S2255_GrabFrame Lib "s2255.dll" Alias "_S2255_GrabFrame@24" (ByVal hdev As Int32, ByVal chn As Int32, ByVal pFrame() As Byte, ByVal size As Int32, ByVal timeout As Int32, ByRef lpbmi As BITMAPINFO) As Int32
    Public Declare Function S2255_GetVidStatus Lib "s2255.dll" Alias "_S2255_GetVidStatus@12" (ByVal hdev As Int32, ByVal chn As Int32, ByRef status As Int32) As Int32
    ''' <summary>
    ''' pdest is ByRef Byte, so passing the first element of a byte array, arr(0), hands the native
    ''' side the address of the array's data, pinned for the call.
    ''' </summary>
    Public Declare Function S2255_vbnetonly_copy_buf Lib "s2255.dll" Alias "_S2255_vbnetonly_copy_buf@16" (ByVal idx As Int32, ByRef pframe As FRAME, ByVal lpbmi As IntPtr, ByRef pdest As Byte) As Int32
#End Region

#Region " Declare for Windows"
    ''' <summary>
    ''' Returns 0 when the handle is signaled and &amp;H102 on timeout; -1 as dwMilliseconds is the
    ''' Win32 INFINITE value.
    ''' </summary>
    Public Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As Int32, ByVal dwMilliseconds As Int32) As Int32
    ''' <summary>
    ''' RtlMoveMemory copies Length bytes and gives the right result even when the two ranges
    ''' overlap.
    ''' </summary>
    Public Declare Function CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByVal Destination As IntPtr, ByVal Source As IntPtr, ByVal Length As Int32) As Int32
    Public Declare Function CreateCompatibleDC Lib "gdi32" (ByVal hDC As Int32) As Long
    ''' <summary>
    ''' lpvbits is passed as a pointer to the array's first byte, and its pixel layout has to match
    ''' the BITMAPINFO passed with it.
    ''' </summary>
    Public Declare Function SetDIBitsToDevice Lib "gdi32" (ByVal hDC As IntPtr, ByVal XDest As Int32, ByVal YDest As Int32, ByVal cx As Int32, ByVal cy As Int32, ByVal XSrc As Int32, ByVal YSrc As Int32, ByVal uStartScan As Int32, ByVal cScanLines As Int32, ByVal lpvbits As Byte(), ByRef lpbmi As BITMAPINFO, ByVal fuColorUse As Int32) As Int32
#End Region

    ''' <summary>
    ''' Scale codes run opposite to the number in their names: SCALE_4CIFS is 1 and SCALE_1CIFS is
    ''' 3.
    ''' </summary>
    Public Const SCALE_4CIFS = &H1
    Public Const SCALE_2CIFS = &H2
    Public Const SCALE_1CIFS = &H3

    Public Const FORMAT_NTSC = &H1
    Public Const FORMAT_PAL = &H2


    Public Const COLOR_YUVPL = &H1
    ''' <summary>
    ''' COLOR_YUY2 has the same value, &amp;H2, as COLOR_YUVPK, so the two compare equal after
    ''' masking.
    ''' </summary>
    Public Const COLOR_YUY2 = &H2

    ''' <summary>
    ''' The DEF_ constants give a starting value for each MODE2255 field of the same name except
    ''' format and reserved; DEF_SATURATION is &amp;H80, that is 128.
    ''' </summary>
    Public Const DEF_SCALE = SCALE_4CIFS
    Public Const DEF_COLOR = &H3203
    Public Const DEF_FDEC = FDEC_1
    Public Const DEF_BRIGHT = 0
    Public Const DEF_CONTRAST = &H5CL '92
    Public Const DEF_SATURATION = &H80L
    Public Const DEF_HUE = 0
    ''' <summary>
    ''' BUFFER_SIZE, &amp;H40 = 64, equals the number of FRAME and lpbmi slots in BUFFER2255.
    ''' </summary>
    Public Const BUFFER_SIZE = &H40

End Module
