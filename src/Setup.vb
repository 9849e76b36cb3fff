''' <summary>
''' Holds shared device settings and helpers: USB vendor and product IDs written as hex strings and
''' converted when the module initializes, input filters that drop invalid characters and report how
''' many were dropped, process-closing routines and busy-wait delays. Hex2Dec goes through HexCheck,
''' so each conversion resets HexCheckErr, which callers read after the call.
''' </summary>
Module Setup

    Public HID_select As Boolean
    Public HID_selection As String
    ''' <summary>
    ''' Each ID goes through Hex2Dec; for example "2A8D" gives 2*4096+10*256+8*16+13 = 10893, and
    ''' the Long result is narrowed into Integer.
    ''' </summary>
    Public VID_OLD As Integer = Hex2Dec("957")
    Public VID_NEW As Integer = Hex2Dec("2A8D")
    Public PID As Integer = Hex2Dec("A018")
    Public BL_PID As Integer = Hex2Dec("B118")
    Public Data_Rd_Successful As Boolean
    Public DUT_list_DevicePathName(100) As String
    Public HexCheckErr As Integer
    Public DecCheckErr As Integer

    Function Hex2Dec(ByVal InputHex As String) As Long
        ' If no hex digits remain, Long.Parse gets an empty string and throws a FormatException.
        Return Long.Parse(HexCheck(InputHex), System.Globalization.NumberStyles.AllowHexSpecifier)
    End Function

    Function HexCheck(ByVal InputHex As String) As String
        Dim i As Integer
        Dim CheckString As String
        Dim Temp As String

        ' The counter is reset on each call, so it reflects only this input; for example "0x1F"
        ' keeps "01F", which parses to 31, and sets the counter to 1.
        HexCheckErr = 0
        Temp = ""
        For i = 1 To Len(InputHex)
            CheckString = UCase(Mid(InputHex, i, 1))
            If IsNumeric(CheckString) Then
                Temp = Temp & CheckString
            Else
                If CheckString = "A" Or CheckString = "B" Or CheckString = "C" Or CheckString = "D" Or CheckString = "E" Or CheckString = "F" Then
                    Temp = Temp & CheckString
                Else
                    HexCheckErr = HexCheckErr + 1
                End If
            End If
        Next
        Return Trim(Temp)
    End Function

    Function DecCheck(ByVal InputDec As String) As String
        Dim i As Integer
        Dim CheckString As String
        Dim Temp As String

        DecCheckErr = 0
        Temp = ""
        For i = 1 To Len(InputDec)
            CheckString = Mid(InputDec, i, 1)
            If IsNumeric(CheckString) Then
                Temp = Temp & CheckString
            Else
                DecCheckErr = DecCheckErr + 1
            End If
        Next
        Return Trim(Temp)
    End Function

    Sub CloseApp(ByVal strApplicationTitle As String)
        Dim clsProcess As Process
        For Each clsProcess In Process.GetProcesses()
            If clsProcess.ProcessName = strApplicationTitle Then
                clsProcess.Kill()
            End If
        Next
    End Sub

    Sub CloseTxt(ByVal strFileTitle As String)
        Dim clsProcess As Process
        For Each clsProcess In Process.GetProcesses()
            If clsProcess.ProcessName = "notepad" Then
                ' InStr returns a 1-based position, or 0 when the text is absent, so any match
                ' converts to True.
                If InStr(clsProcess.MainWindowTitle, strFileTitle) Then
                    clsProcess.Kill()
                End If
            End If
        Next
    End Sub

    Sub Wait(ByVal wait_seconds As Long)
        Dim T1 As Double
        Dim T2 As Double

        T1 = Now.Ticks
        Do
            T2 = Now.Ticks
        Loop While 10 ^ -7 * (T2 - T1) < wait_seconds
    End Sub

    Sub Wait_ms(ByVal wait_ms As Long)
        Dim T1 As Long
        Dim T2 As Long

        T1 = Now.Ticks
        Do
            T2 = Now.Ticks
        Loop While 10 ^ -4 * (T2 - T1) < wait_ms
    End Sub
End Module
