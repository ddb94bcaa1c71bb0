' Shared constants, Win32 declarations and small helpers for a program that talks to a two-channel
' SWR meter over a command protocol. Commands are text that starts with a colon and a code;
' complete commands end in a carriage return, while the setter and scale-exponent constants carry
' no terminator. GetCMDTable maps the bare code prefixes to readable names. The remaining helpers
' resolve folders, round values, convert numbers, handle locale separators, and combine or place
' bitmaps. A few public fields (versionFW, descrFW, CommandLineArgs, flagAliveMsg) are mutable
' state that any code in the program can read or overwrite.
Imports System.ComponentModel.Design
Imports Microsoft.Win32

Module CommonFunctions


    ' Display a message when a module/method encounters an unexpected exception
    Public Sub DisplayException(ByVal moduleName As String, ByVal methodName As String, ByVal e As Exception)
        ' Builds a three-line text from the exception message, the module name and the method
        ' name, separated by CR LF. It shows the text in a modal box with only an OK button, so
        ' the caller resumes only after the user closes it.
        Dim message As String
        Dim caption As String

        Dim buttons As MessageBoxButtons


        ' Create the message
        message = "Exception: " & e.Message & ControlChars.CrLf & _
                  "Module: " & moduleName & ControlChars.CrLf & _
                  "Method: " & methodName


        ' Display the message
        caption = "Unexpected Exception"
        buttons = MessageBoxButtons.OK
        MessageBox.Show(message, caption, buttons)
    End Sub

    ''' <summary>
    ''' GetTickCount counts milliseconds since system start. As a signed Integer it turns negative
    ''' after about 24.9 days, and the underlying 32-bit count wraps after about 49.7 days.
    ''' </summary>
    Public Declare Function GetTickCount Lib "kernel32.dll" () As Integer
    Public Declare Sub Sleep Lib "kernel32" (ByVal dwMiliseconds As Integer)
    ''' <summary>
    ''' Both calls write a 64-bit value through the ByRef argument. Elapsed seconds are the
    ''' difference of two counter reads divided by the frequency: counts 3,000,000 apart at a
    ''' frequency of 10,000,000 give 0.3 s.
    ''' </summary>
    Public Declare Function QueryPerformanceCounter Lib "kernel32" (ByRef X As Long) As Boolean
    Public Declare Function QueryPerformanceFrequency Lib "kernel32" (ByRef X As Long) As Boolean

    ''' <summary>
    ''' This is the ANSI entry point, and the ByVal String is marshalled as a buffer that the call
    ''' fills. Only ThousandSeparator uses it, together with the three private constants below.
    ''' </summary>
    Private Declare Function GetLocaleInfo Lib "kernel32" Alias "GetLocaleInfoA" (ByVal Locale As Integer, ByVal LCType As Integer, ByVal lpLCData As String, ByVal cchData As Integer) As Integer
    Private Const LOCALE_USER_DEFAULT As Integer = &H400
    Private Const LOCALE_SDECIMAL As Integer = &HE
    Private Const LOCALE_STHOUSAND As Integer = &HF

    ''' <summary>
    ''' These are the wCommand values passed to HtmlHelp below.
    ''' </summary>
    Public Const HH_DISPLAY_TOPIC As Int32 = &H0
    Public Const HH_DISPLAY_TOC As Int32 = &H1
    Public Const HH_DISPLAY_INDEX As Int32 = &H2
    Public Const HH_DISPLAY_SEARCH As Int32 = &H3
    Public Const HH_HELP_CONTEXT As Int32 = 15
    Public Const HH_CLOSE_ALL As Int32 = 18

    Public Declare Function HtmlHelp Lib "hhctrl.ocx" Alias "HtmlHelpA" (ByVal hwnd As Integer, ByVal lpHelpFile As String, ByVal wCommand As Integer, ByVal dwData As String) As Integer
    Public Declare Function ReleaseCapture Lib "user32" () As Integer

    '''''''' COSTANTI INTERNE APPLICAZIONE ''''''''

    Public Enum onLineStatus
        offLine = 0
        inProgress = 1
        onLine = 2
    End Enum

    Public Enum runningStatus
        DoNothing = 0
        Sweeping = 1
    End Enum

    ' codici utilizzati dal nuovo dongle USB con microcontrollore
    Public Const VENDOR_ID As UInt16 = &H4D8
    Public Const PRODUCT_ID As UInt16 = &HFD01

    Public Const STR_ID_0 As String = "2CH SWR Meter by teltatix"
    Public Const STR_ID_1 As String = "2ChSWR-1  "
    Public Const STR_ID_2 As String = "2ChSWR-2  "

    ' stesse stringhe inserite nelle IC del micro
    Public Const DESC_ID_1 As String = "SWM2 RS232"
    Public Const DESC_ID_2 As String = "SWM3 USB"

    ''' <summary>
    ''' versionFW and descrFW start as placeholder text. Because they are public fields, any code
    ''' can overwrite them.
    ''' </summary>
    Public Const CURRENT_SW As String = "02.06"
    Public versionFW As String = "--.--"
    Public descrFW As String = ""

    ''' <summary>
    ''' The trailing backslash lets subkey or value paths be appended directly.
    ''' </summary>
    Public Const REGISTRY_KEY As String = "Software\BrareVik\SWR Meter\"

    Public CommandLineArgs As System.Collections.ObjectModel.ReadOnlyCollection(Of String)

    Public Const DEBUG_LOG_FILENAME As String = "SwrMeterDebug.log"
    Public Const DATA_LOG_FILENAME As String = "SwrMeter.csv"
    Public Const CSV_CHAR As String = ";"

    '#####################################################################################################

    Public Const FORMAT_SWR As String = "0.0"
    Public Const FORMAT_Z5 As String = "00000"

    ''' <summary>
    ''' Each row holds a display label, a code and two numbers, stored as Object, so readers must
    ''' convert them. The codes run 0 to 5 and then 7 and 8, so from the seventh row on the code no
    ''' longer equals the row index; look rows up by the code column. The third column is the
    ''' label's watts divided by 100, for example 500W gives 5.
    ''' </summary>
    Public pwrScaleArray(,) As Object = {{"50W", 0, 0.5, 10}, _
                                    {"100W", 1, 1, 141}, _
                                    {"200W", 2, 2, 200}, _
                                    {"500W", 3, 5, 316}, _
                                    {"1KW", 4, 10, 447}, _
                                    {"2KW", 5, 20, 632}, _
                                    {"250W", 7, 2.5, 224}, _
                                    {"1.5KW", 8, 15, 547}}

    '#####################################################################################################
    ' NOTE: standard names help to implement the log file
    '#####################################################################################################
    '()*COMMANDS
    Public Const CMD_SYNC As String = ":11" & vbCr
    ''' <summary>
    ''' CMD_SYNC and CMD_StartData are the same string ":11", so both map to "CMD_StartData" in
    ''' GetCMDTable.
    ''' </summary>
    Public Const CMD_AutoChannel As String = ":00" & vbCr 'change channel automatic
    Public Const CMD_SWRA As String = ":01" & vbCr
    Public Const CMD_SWRB As String = ":02" & vbCr
    Public Const CMD_AB As String = ":03" & vbCr
    Public Const CMD_PWRA As String = ":04" & vbCr
    Public Const CMD_PWRB As String = ":05" & vbCr
    Public Const CMD_ScaleMode As String = ":06" & vbCr
    Public Const CMD_StopData As String = ":10" & vbCr
    Public Const CMD_StartData As String = ":11" & vbCr
    Public Const CMD_OneShot As String = ":12" & vbCr
    Public Const CMD_Config As String = ":16" & vbCr
    Public Const CMD_RxScaleMultiplier As String = ":17" & vbCr

    ''' <summary>
    ''' These setter codes have no carriage return. GetCMDTable uses them directly as keys, which
    ''' matches the bare two-digit keys used elsewhere in that table.
    ''' </summary>
    Public Const CMD_SetnFwdMin As String = ":20"
    Public Const CMD_SetSwrMaxA As String = ":21"
    Public Const CMD_SetSwrMaxB As String = ":22"
    Public Const CMD_SetDelay1 As String = ":23"
    Public Const CMD_SetDelay2 As String = ":24"
    Public Const CMD_SetScaleMinA As String = ":25"
    Public Const CMD_SetScaleMaxA As String = ":26"
    Public Const CMD_SetScaleMinB As String = ":27"
    Public Const CMD_SetScaleMaxB As String = ":28"
    Public Const CMD_SetScaleDelay As String = ":29"

    Public Const CMD_ScalaAutoA As String = ":30" & vbCr
    Public Const CMD_Scala100A As String = ":31" & vbCr
    Public Const CMD_Scala1KA As String = ":32" & vbCr
    Public Const CMD_ScalaAutoB As String = ":33" & vbCr
    Public Const CMD_Scala100B As String = ":34" & vbCr
    Public Const CMD_Scala1KB As String = ":35" & vbCr
    Public Const CMD_LCDplus As String = ":36+" & vbCr
    Public Const CMD_LCDminus As String = ":36-" & vbCr
    Public Const CMD_TxScaleMultiplier As String = ":37"
    Public Const CMD_ScalaExpA As String = ":38"
    Public Const CMD_ScalaExpB As String = ":39"

    '#####################################################################################################

    Public Const CMD_GOTO_SLEEP As String = ":90" & vbCr
    ''' <summary>
    ''' Both strings are the ":94" code followed by a five-digit argument. GetCMDTable maps only the
    ''' ":94" prefix.
    ''' </summary>
    Public Const CMD_SLOWPC_ON As String = ":9400001" & vbCr
    Public Const CMD_SLOWPC_OFF As String = ":9400000" & vbCr

    Public Const CMD_TAKECONTROL As String = ":95" & vbCr
    Public Const CMD_EXITCONTROL As String = ":96" & vbCr
    Public Const CMD_ALIVE As String = ":98" & vbCr
    Public Const CMD_ID As String = ":99" & vbCr

    ''' <summary>
    ''' Unlike every other key, this constant includes the carriage return, so its GetCMDTable key
    ''' is ":*" followed by vbCr.
    ''' </summary>
    Public Const CMD_RESETPIC As String = ":*" & vbCr


    Public flagAliveMsg As Boolean = True
    ' numero di byte del pacchetto dati da far inviare al PIC
    Public Const SwrDataLengh As Integer = 21
    Public Const RETRY_MAX As Integer = 3
    '   inteval time to check alive conntact
    Public Const CONNECTION_ALIVE_TIME As Integer = 2000
    ' time RX without device response
    Public Const RX_TIMEOUT As Integer = 500
    ''' <summary>
    ''' The background receive and round-trip limits are six times the standard ones (3000 against
    ''' 500).
    ''' </summary>
    Public Const RX_BACKGROUND_TIMEOUT As Integer = 3000
    ' standard total time tx-rx
    Public Const RTX_DEFAULT_TIMEOUT As Integer = 500
    ' background total time tx-rx
    Public Const RTX_BACKGROUND_TIMEOUT As Integer = 3000
    ' total time tx
    Public Const TX_TIME As Integer = 150

    ''' <summary>
    ''' Returns a new Hashtable on each call. Hashtable.Add throws ArgumentException on a duplicate
    ''' key, so every prefix added here must be distinct. Looking up an absent code returns Nothing.
    ''' Some names differ from the constant names (":36" maps to CMD_LcdBacklight, ":90" to
    ''' CMD_SwitchOFF), and ":14" and ":15" have no constant in this module.
    ''' </summary>
    Public Function GetCMDTable() As Hashtable
        Dim table As New Hashtable
        table.Add(":00", "CMD_AutoChannel")
        table.Add(":01", "CMD_SwrA")
        table.Add(":02", "CMD_SwrB")
        table.Add(":03", "CMD_A&B")
        table.Add(":04", "CMD_PwrA")
        table.Add(":05", "CMD_PwrB")
        table.Add(":06", "CMD_ScaleMode")
        table.Add(":10", "CMD_StopData")
        table.Add(":11", "CMD_StartData")
        table.Add(":12", "CMD_OneShot")

        table.Add(":14", "CMD_RxA")
        table.Add(":15", "CMD_RxB")
        table.Add(":16", "CMD_CONFIG")
        table.Add(":17", "CMD_RxScaleMultiplier")

        table.Add(CMD_SetnFwdMin, "CMD_SetnFwdMin")
        table.Add(CMD_SetSwrMaxA, "CMD_SetSwrMaxA")
        table.Add(CMD_SetSwrMaxB, "CMD_SetSwrMaxB")
        table.Add(CMD_SetDelay1, "CMD_SetDelay1")
        table.Add(CMD_SetDelay2, "CMD_SetDelay2")
        table.Add(CMD_SetScaleMinA, "CMD_SetScaleMinA")
        table.Add(CMD_SetScaleMaxA, "CMD_SetScaleMaxA")
        table.Add(CMD_SetScaleMinB, "CMD_SetScaleMinB")
        table.Add(CMD_SetScaleMaxB, "CMD_SetScaleMaxB")
        table.Add(CMD_SetScaleDelay, "CMD_SetScaleDelay")

        table.Add(":30", "CMD_ScalaAutoA")
        table.Add(":31", "CMD_Scala100A")
        table.Add(":32", "CMD_Scala1KA")
        table.Add(":33", "CMD_ScalaAutoB")
        table.Add(":34", "CMD_Scala100B")
        table.Add(":35", "CMD_Scala1KB")
        table.Add(":36", "CMD_LcdBacklight")
        table.Add(CMD_TxScaleMultiplier, "CMD_TxScaleMultiplier")
        table.Add(CMD_ScalaExpA, "CMD_ScalaExpA")
        table.Add(CMD_ScalaExpB, "CMD_ScalaExpB")

        table.Add(":90", "CMD_SwitchOFF")

        table.Add(":94", "CMD_SlowPC")

        table.Add(":95", "CMD_TakeControl")
        table.Add(":96", "CMD_ExitControl")
        table.Add(":98", "CMD_Alive")
        table.Add(":99", "CMD_RequestID")

        table.Add(CMD_RESETPIC, "CMD_ResetPIC")
        Return table

    End Function
    ' ---------------- util functions

    Public Function getIniDir() As String
        ' Strips a trailing build folder from the startup path, using case-sensitive suffix checks
        ' in order. For example, "C:\App\bin\Debug" passes only the second check and loses 10
        ' characters, giving "C:\App". The initial "C:" is always overwritten.
        Dim iniDir As String = "C:"
        iniDir = Application.StartupPath
        If iniDir.EndsWith("\bin") Then
            iniDir = iniDir.Substring(0, iniDir.Length - 4)
        End If
        If iniDir.EndsWith("\bin\Debug") Then
            iniDir = iniDir.Substring(0, iniDir.Length - 10)
        End If
        If iniDir.EndsWith("\bin\Release") Then
            iniDir = iniDir.Substring(0, iniDir.Length - 12)
        End If
        Return iniDir

    End Function

    Public Function Arrotonda10(ByVal Valore As Double) As Double
        Dim Temp As Double
        Dim ValoreArrotondato As Double
        ' Rounds up to a multiple of 10: 23 gives 2.3, Int gives 2, plus 1 gives 3, and the result
        ' is 30, while 40 stays 40. Int floors toward negative infinity, so -23 gives -2.3, then
        ' -3, then -2, and the result is -20, which is also toward positive infinity.
        Temp = (Valore / 10)
        If Int(Temp) = Temp Then
            ValoreArrotondato = Valore
        Else
            Temp = Int(Temp) + 1
            ValoreArrotondato = Temp * 10
        End If
        Return ValoreArrotondato
    End Function

    Public Function Dec2BCD(ByRef N10 As Integer)
        Dim N16 As Integer
        ' Packs tens into the high nibble and units into the low one: 47 gives (40/10)*16 + 7 =
        ' 71, returned as Chr(71). This is only BCD for 0 to 99 (123 gives 195). Codes above 127
        ' go through Chr's code-page conversion. The result is an untyped Object, and N10 is not
        ' modified.
        N16 = ((N10 - (N10 Mod 10)) / 10) * 16 + (N10 Mod 10)
        Return Chr(N16)
    End Function

    Public Function ThousandSeparator() As String
        Dim sTH As String
        Dim nTH As Integer
        ' The ANSI call writes into this preallocated 10-character buffer. nTH is the count it
        ' returns, with the terminating null, and a failed call returns 0, which gives an empty
        ' string.
        sTH = New String("a", 10)
        nTH = GetLocaleInfo(LOCALE_USER_DEFAULT, LOCALE_STHOUSAND, sTH, 10)
        ThousandSeparator = Microsoft.VisualBasic.Left$(sTH, Math.Max(nTH - 1, 0))
    End Function

    Public Function decimalSeparator() As String
        Dim decSep As String
        ' CStr(0.5) formats with the current culture, as "0.5" or "0,5", so the second character
        ' is the decimal separator. This assumes the separator is a single character.
        decSep = Mid$(CStr(0.5), 2, 1)
        Return decSep
    End Function

    Public Function aggiornaSepDecimale(ByRef record) As String
        ' Under a "." culture, commas become "."; otherwise dots become the culture separator, so
        ' "1.5" becomes "1,5" under a comma culture. Every comma or dot in the record is replaced,
        ' not only decimal points. Field separators survive because CSV_CHAR is ";".
        If Mid$(CStr(0.5), 2, 1) = "." Then
            Return Replace(record, ",", decimalSeparator)
        Else
            Return Replace(record, ".", decimalSeparator)
        End If
    End Function

    Public Function mergeImgSideBySide(ByVal pic1 As Image, ByVal pic2 As Image) As Image
        Dim w, h As Integer
        Dim totWidth As Integer
        ' The width is the sum of both widths and the height is the taller of the two. The area
        ' beside the shorter image stays at the new Bitmap's initial pixels. The caller owns the
        ' returned bitmap, and only the Graphics object is disposed here.
        totWidth = pic1.Width + pic2.Width
        If pic1.Height >= pic2.Height Then
            h = pic1.Height
        Else
            h = pic2.Height
        End If
        Dim bmp As New Bitmap(totWidth, h)
        Dim g As Graphics = Graphics.FromImage(bmp)
        g.DrawImage(pic1, 0, 0)
        g.DrawImage(pic2, pic1.Width, 0)
        mergeImgSideBySide = bmp
        g.Dispose()
    End Function

    Public Function mergeImgUpDown(ByVal pic1 As Image, ByVal pic2 As Image) As Image
        Dim w, h As Integer
        Dim totHeight As Integer
        ' This is the vertical counterpart: the width is the wider of the two, the height is the
        ' sum, and pic2 starts at pic1's height.
        If pic1.Width >= pic2.Width Then
            w = pic1.Width
        Else
            w = pic2.Width
        End If
        totHeight = pic1.Height + pic2.Height
        Dim bmp As New Bitmap(w, totHeight)
        Dim g As Graphics = Graphics.FromImage(bmp)
        g.DrawImage(pic1, 0, 0)
        g.DrawImage(pic2, 0, pic1.Height)
        mergeImgUpDown = bmp
        g.Dispose()
    End Function

    Public Function resizeImg(ByVal pic As Image, ByVal wide As Integer, ByVal high As Integer) As Image
        ' Does not scale the image. It draws pic at its own size on an Aqua background, shifted
        ' right by (wide - pic.Width)/20; for example, wide 400 and a 200-pixel image give x = 10.
        ' Parts beyond the bitmap are cropped, and a wider image gives a negative shift.
        Dim bmp As New Bitmap(wide, high)
        Dim g As Graphics = Graphics.FromImage(bmp)
        g.Clear(Color.Aqua)
        g.DrawImage(pic, CSng((wide - pic.Width) / 20), 0.0F)
        resizeImg = bmp
        g.Dispose()
    End Function

    Public Function StrToByteArray(ByVal str As String) As Byte()
        ' GetBytes adds no byte-order mark. Non-ASCII characters take several bytes each, so the
        ' array can be longer than str.Length.
        Dim encoding As New System.Text.UTF8Encoding()
        Return encoding.GetBytes(str)
    End Function

    Public Sub restartApplication()

        ' Closes the main form, then pumps messages 51 times with 1 ms sleeps so the close can be
        ' processed before Application.Restart starts a new instance. End then stops this process
        ' if Restart returns.
        Dim AppName As String
        AppName = System.IO.Path.GetFileName(Application.ExecutablePath)
        MsgBox(AppName & " now restarts.", MsgBoxStyle.Information, STR_ID_0)
        frmMain.Close()
        Dim i As Integer
        For i = 0 To 50
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(1)
        Next
        System.Windows.Forms.Application.Restart()
        Beep()
        End
    End Sub

    '#########################################
    Public Function getdataDir() As String
        ' Returns CommonApplicationData\BrareVik, creating the folder when it is missing. If the
        ' check or the creation throws, for example for lack of permission, the method returns
        ' "C:" instead.
        Dim path1 As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        path1 = path1 & "\BrareVik"
        Dim MyFolder As New IO.DirectoryInfo(path1)
        Try
            If MyFolder.Exists Then
                Return path1
            Else
                ' try to create data directory
                MyFolder.Create()
            End If
        Catch
            path1 = "C:"
        End Try
        Return path1
    End Function

End Module
