' Controls a USB HID instrument with two switches by sending text commands as output reports and
' reading text replies from input reports. Initialize scans the HID device paths and keeps those
' whose vendor and product IDs match Setup and whose product string equals the requested model. It
' then picks the one with the requested serial and opens it for read/write through a FileStream.
' Each public query or command goes through Write_uController and then OnRead, which share that
' stream and leave the reply in Data_Array. Initialize must succeed first, because those methods
' throw while myDeviceDetected is False, and Close or a failed stream check clears the flag again.
' InstrumentList runs the same scan without connecting.
Imports System.IO
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices

Public Class AgU1816x

#Region "Enumerations"
    ''' <summary>
    ''' Status codes returned by the switch methods: zero means the instrument answered "Completed"
    ''' or a value, and negative values are errors. The two INVALID codes are produced locally,
    ''' before anything is sent.
    ''' </summary>
    Enum StatusEnum
        STAT_SUCCESS = 0
        HARDWARE_ERROR = -1
        SYNTAX_ERROR = -2
        DISCONNECTED = -3
        INVALID_SWITCH_NO = -4
        INVALID_SWITCH_PATH = -5
    End Enum
#End Region
#Region " Allocations "
    Private deviceNotificationHandle As IntPtr 'Handle for requesting to receive device notifications
    ''' <summary>
    ''' Stream over hidHandle that carries every report after Initialize. Write_uController and
    ''' OnRead both use it, and CloseCommunications closes it.
    ''' </summary>
    Private fileStreamdevicedata As System.IO.FileStream
    ''' <summary>
    ''' Handle shared by enumeration and the live connection. InstrumentList and Initialize reuse
    ''' this same field while probing device paths.
    ''' </summary>
    Private hidHandle As SafeFileHandle
    Private hidUsage As String
    ''' <summary>
    ''' Connection gate: each public command method throws while this is False. Only Initialize sets
    ''' it True, and CloseCommunications resets it.
    ''' </summary>
    Private myDeviceDetected As Boolean
    Private myDevicePathName As String
    Private MyDeviceManagement As New DeviceManagement
    Private MyHid As New Hid
    ''' <summary>
    ''' Text of the last reply decoded by OnRead, including any trailing Chr(0) padding until a
    ''' caller replaces and trims it.
    ''' </summary>
    Private Data_Array As String
#End Region

    ''' <summary>
    ''' Closes the stream before the handle it wraps, then marks the instrument as not connected so
    ''' later commands throw until Initialize runs again.
    ''' </summary>
    Private Sub CloseCommunications()

        If (fileStreamdevicedata IsNot Nothing) Then
            fileStreamdevicedata.Close()
        End If

        If Not (hidHandle Is Nothing) AndAlso Not hidHandle.IsInvalid Then
            hidHandle.Close()
        End If

        myDeviceDetected = False

    End Sub
    ''' <summary>
    ''' Asks MyHid for the input buffer count on the current hidHandle. Initialize calls it while
    ''' the query-only handle is still open, and any exception passes up unchanged.
    ''' </summary>
    Private Sub GetInputReportBufferSize()
        Dim InputBuffer As Int32 'The number of input buffers for the device
        Try
            MyHid.GetNumberOfInputBuffers(hidHandle, InputBuffer)

        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Public teardown. Any failure while closing is rethrown to the caller as is.
    ''' </summary>
    Public Sub Close()
        Try
            CloseCommunications()

        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Connects to the unit whose product string equals ModelNo and whose serial equals SerialNo.
    ''' It throws "Device not found." when none matches and "Failed to connect to device." when the
    ''' match cannot be opened or queried.
    ''' </summary>
    Public Sub Initialize(ByVal ModelNo As String, ByVal SerialNo As String)
        Dim readBuffer() As Byte = Nothing
        Dim writeBuffer() As Byte = Nothing
        Dim devicepath(127) As String
        Dim hidGuid As New Guid
        Dim VIDPIDsn As List(Of String)
        Dim DUT_ListCount As Integer
        Dim entryString As String
        Dim ctr As Integer = 0
        Dim hidModel As String
        Dim hidSerialNo As String
        ' One unmanaged buffer of 126 bytes is reused for every serial and product string read
        ' during the scan, and it is freed after the loop.
        Dim pBuffer As IntPtr = Marshal.AllocHGlobal(126)
        VIDPIDsn = New List(Of String)

        ' Get the GUID for HID Class
        Hid.HidD_GetHidGuid(hidGuid)

        ' Fills devicepath, which has 128 slots, with the paths of present HID-class devices.
        MyDeviceManagement.FindDeviceFromGuid(hidGuid, devicepath)

        'Trying to open each device in the array of devices that match the HID GUID.
        For i As Integer = 0 To devicepath.Length - 1 Step 1
            ' Access 0 opens the device for attribute and string queries only, so devices held by
            ' other processes can still be inspected.
            hidHandle = FileIO.CreateFile(devicepath(i), 0, FileIO.FileShareWrite Or FileIO.FileShareRead, IntPtr.Zero, FileIO.OpenExisting, 0, 0)
            If Not (hidHandle.IsInvalid) Then
                MyHid.DeviceAttributes.Size = Marshal.SizeOf(MyHid.DeviceAttributes)
                If Hid.HidD_GetAttributes(hidHandle, MyHid.DeviceAttributes) Then
                    ' A device qualifies when its vendor ID is either Setup.VID_OLD or
                    ' Setup.VID_NEW and its product ID is Setup.PID.
                    If ((MyHid.DeviceAttributes.VendorID = Setup.VID_OLD) Or (MyHid.DeviceAttributes.VendorID = Setup.VID_NEW)) And (MyHid.DeviceAttributes.ProductID = Setup.PID) Then
                        hidModel = ""
                        hidSerialNo = ""

                        ' The strings stay empty when a query fails, so such a device can only
                        ' match a blank ModelNo.
                        If Hid.HidD_GetSerialNumberString(hidHandle, pBuffer, 126) Then
                            hidSerialNo = Marshal.PtrToStringAuto(pBuffer)
                        End If

                        If Hid.HidD_GetProductString(hidHandle, pBuffer, 126) Then
                            hidModel = Marshal.PtrToStringAuto(pBuffer)
                        End If

                        ' Exact model match. The path goes into Setup.DUT_list_DevicePathName at
                        ' index ctr and the serial goes into VIDPIDsn at the same position, so
                        ' both lists stay index-aligned for the serial search below.
                        If hidModel = ModelNo Then
                            myDevicePathName = devicepath(i)
                            Setup.DUT_list_DevicePathName(ctr) = myDevicePathName
                            VIDPIDsn.Add(hidSerialNo)
                            ctr = ctr + 1
                        End If
                        hidHandle.Close()
                    Else
                        hidHandle.Close()
                    End If
                Else
                    hidHandle.Close()
                End If
            End If
        Next i
        ' The buffer is released only on this path, after the loop completes.
        Marshal.FreeHGlobal(pBuffer)

        ' Drops any earlier connection before opening the chosen device.
        CloseCommunications()

        ' Erase sets both local buffers to Nothing, so the Array.Resize calls below start from
        ' fresh arrays.
        Erase writeBuffer
        Erase readBuffer

        ' Any exception in this block, including the one thrown below for an unopenable device,
        ' reaches the caller as "Failed to connect to device.".
        Try
            myDeviceDetected = False
            For DUT_ListCount = 0 To VIDPIDsn.Count() - 1
                entryString = VIDPIDsn(DUT_ListCount)
                ' InStr > 0 with equal lengths means the whole serial matches. For example, "AB12"
                ' against "AB123" fails on length even though it contains the text. The first
                ' match wins.
                If ((InStr(entryString, SerialNo) > 0) And (entryString.Length = SerialNo.Length)) Then
                    myDevicePathName = Setup.DUT_list_DevicePathName(DUT_ListCount)
                    ' The device is opened query-only first, to read its capabilities.
                    hidHandle = FileIO.CreateFile(myDevicePathName, 0, FileIO.FileShareWrite Or FileIO.FileShareRead, IntPtr.Zero, FileIO.OpenExisting, 0, 0)
                    myDeviceDetected = True
                    Exit For
                End If
            Next DUT_ListCount

            If (myDeviceDetected) Then
                ' Capabilities hold the report lengths that size every later read and write.
                MyHid.Capabilities = MyHid.GetDeviceCapabilities(hidHandle)
                hidUsage = MyHid.GetHidUsage(MyHid.Capabilities)
                GetInputReportBufferSize()
                hidHandle.Close()

                ' The device is reopened with read and write access for the live connection, so
                ' the query-only handle above is closed first.
                hidHandle = FileIO.CreateFile(myDevicePathName, FileIO.GENERIC_READ Or FileIO.GENERIC_WRITE, FileIO.FileShareWrite Or FileIO.FileShareRead, IntPtr.Zero, FileIO.OpenExisting, 0, 0)

                If Not (hidHandle.IsInvalid) Then
                    If (MyHid.Capabilities.InputReportByteLength > 0) Then
                        Array.Resize(readBuffer, MyHid.Capabilities.InputReportByteLength)
                        ' The stream is created only when the device reports an input length, and
                        ' its buffer size equals one input report.
                        fileStreamdevicedata = New FileStream(hidHandle, FileAccess.ReadWrite, readBuffer.Length, False)
                    End If
                    If MyHid.Capabilities.OutputReportByteLength > 0 Then
                        Array.Resize(writeBuffer, MyHid.Capabilities.OutputReportByteLength)
                    End If
                    ' Discards input reports queued before the connection, so the first reply read
                    ' belongs to the first command.
                    MyHid.FlushQueue(hidHandle)
                Else
                    ' The unit is there but cannot be opened for reading and writing, for example
                    ' because another process holds it, so it is not connected.
                    myDeviceDetected = False
                    Throw New Exception("Failed to connect to device.")
                End If

            End If

        Catch ex As Exception
            Throw New Exception("Failed to connect to device.")
        End Try

        ' Reached with no exception when no listed serial matched.
        If (myDeviceDetected = False) Then
            Throw New Exception("Device not found.")
        End If

    End Sub

    ''' <summary>
    ''' Sends one command as a single output report. Byte 0 is the HID report ID, which is 0 here,
    ''' and bytes 1 onward are the command's character codes. The command must fit in
    ''' OutputReportByteLength minus 1 bytes.
    ''' </summary>
    Private Sub Write_uController(ByVal scpi_input As String)
        Dim writeBuffer() As Byte = Nothing
        Dim readBuffer() As Byte = Nothing
        Dim Index As Integer
        Dim Data As String

        If (MyHid.Capabilities.OutputReportByteLength > 0) Then
            Array.Resize(writeBuffer, MyHid.Capabilities.OutputReportByteLength)
        End If

        ' Example: "SYST:SN?" fills bytes 1 to 8, and the rest of the report stays zero. The full
        ' report length is always written.
        writeBuffer(0) = 0
        For Index = 1 To Len(scpi_input)
            Data = Mid(scpi_input, Index, 1)
            writeBuffer(Index) = CByte(Asc(Data))
        Next Index

        ' When the stream cannot write, nothing is sent and the connection is closed, so the next
        ' public call throws.
        If fileStreamdevicedata.CanWrite Then
            fileStreamdevicedata.Write(writeBuffer, 0, writeBuffer.Length)
        Else
            CloseCommunications()
        End If

    End Sub
    ''' <summary>
    ''' Reads one input report and rebuilds Data_Array from it. Setup.Data_Rd_Successful ends True
    ''' only when the read path ran.
    ''' </summary>
    Private Sub OnRead()
        Dim readBuffer() As Byte = Nothing
        Dim Index As Integer
        ' The flag is reset first, so a failed read never leaves an earlier True behind.
        Setup.Data_Rd_Successful = False

        If (MyHid.Capabilities.InputReportByteLength > 0) Then
            Array.Resize(readBuffer, MyHid.Capabilities.InputReportByteLength)
        End If
        Data_Array = ""

        If fileStreamdevicedata.CanRead Then
            ' Blocks until a full input report arrives.
            fileStreamdevicedata.Read(readBuffer, 0, readBuffer.Length)

            ' Starts at 1 to skip the report ID. For a 65-byte report this yields 64 characters,
            ' and zero padding becomes Chr(0).
            For Index = 1 To UBound(readBuffer)
                Data_Array = Data_Array + Chr(readBuffer(Index))
            Next Index
            Setup.Data_Rd_Successful = True
        Else
            CloseCommunications()
        End If
    End Sub

#Region "Public function/subs"
    ''' <summary>
    ''' Lists every attached unit whose IDs match Setup and whose product string is one of five
    ''' fixed models. Each entry reads "model,serial", and no connection is opened or changed in
    ''' myDeviceDetected.
    ''' </summary>
    Public Function InstrumentList() As List(Of String)
        Dim devicepath(127) As String
        Dim hidGuid As New Guid
        Dim VIDPIDsn As List(Of String)
        Dim DUT_ListCount As Integer
        Dim hidModel As String
        Dim hidSerialNo As String
        Dim pBuffer As IntPtr = Marshal.AllocHGlobal(126)

        VIDPIDsn = New List(Of String)

        'Get the GUID for HID Class
        Hid.HidD_GetHidGuid(hidGuid)

        MyDeviceManagement.FindDeviceFromGuid(hidGuid, devicepath)

        'Trying to open each device in the array of devices that match the HID GUID.
        For DUT_ListCount = 0 To devicepath.Length - 1 Step 1
            hidHandle = FileIO.CreateFile(devicepath(DUT_ListCount), 0, FileIO.FileShareWrite Or FileIO.FileShareRead, IntPtr.Zero, FileIO.OpenExisting, 0, 0)
            If Not (hidHandle.IsInvalid) Then
                MyHid.DeviceAttributes.Size = Marshal.SizeOf(MyHid.DeviceAttributes)
                If Hid.HidD_GetAttributes(hidHandle, MyHid.DeviceAttributes) Then
                    If ((MyHid.DeviceAttributes.VendorID = Setup.VID_OLD) Or (MyHid.DeviceAttributes.VendorID = Setup.VID_NEW)) And (MyHid.DeviceAttributes.ProductID = Setup.PID) Then
                        hidModel = ""
                        hidSerialNo = ""

                        If Hid.HidD_GetSerialNumberString(hidHandle, pBuffer, 126) Then
                            hidSerialNo = Marshal.PtrToStringAuto(pBuffer)
                        End If

                        If Hid.HidD_GetProductString(hidHandle, pBuffer, 126) Then
                            hidModel = Marshal.PtrToStringAuto(pBuffer)
                        End If

                        ' Unlike Initialize, this keeps only the five listed product strings.
                        If (hidModel = "U1816A") Or (hidModel = "U1816C") Or (hidModel = "U1816E") Or (hidModel = "U1816F") Or (hidModel = "U1816CS40") Then
                            VIDPIDsn.Add(hidModel + "," + hidSerialNo)
                        End If

                        hidHandle.Close()
                    Else
                        hidHandle.Close()
                    End If
                Else
                    hidHandle.Close()
                End If
            End If
        Next DUT_ListCount
        Marshal.FreeHGlobal(pBuffer)
        ' The list is empty when no unit matches. Order follows the devicepath scan.
        Return VIDPIDsn
    End Function
    ''' <summary>
    ''' Returns the reply as read, without the Chr(0) replacement and trim that the switch methods
    ''' apply. SerialNumber and InstrumentFirmwareRevision do the same.
    ''' </summary>
    Public Function InstrumentModel() As String
        If (myDeviceDetected = False) Then
            Throw New Exception("A connection to the instrument has not been established.")
        End If

        Write_uController("SYST:MODEL?")
        Wait_ms(1)
        OnRead()

        Return Data_Array

    End Function
    Public Function SerialNumber() As String
        If (myDeviceDetected = False) Then
            Throw New Exception("A connection to the instrument has not been established.")
        End If

        Write_uController("SYST:SN?")
        Wait_ms(1)
        OnRead()

        Return Data_Array

    End Function
    Public Function InstrumentFirmwareRevision() As String
        If (myDeviceDetected = False) Then
            Throw New Exception("A connection to the instrument has not been established.")
        End If

        Write_uController("SYST:FWREV?")
        Wait_ms(1)
        OnRead()

        Return Data_Array

    End Function
    ''' <summary>
    ''' Sets one switch to a path. Arguments are checked before the connection, so bad values return
    ''' a status and never throw.
    ''' </summary>
    Public Function RFPATH(ByVal SwitchNo As Integer, ByVal PathNo As Integer) As StatusEnum
        ' SwitchNo must be 1 or 2, and PathNo must be 0 to 6.
        If (SwitchNo < 1) Or (SwitchNo > 2) Then
            Return StatusEnum.INVALID_SWITCH_NO
        Else
            If (PathNo < 0) Or (PathNo > 6) Then
                Return StatusEnum.INVALID_SWITCH_PATH
            End If
        End If

        If (myDeviceDetected = False) Then
            Throw New Exception("A connection to the instrument has not been established.")
        End If

        ' Example: SwitchNo 2 and PathNo 5 send "SYST:RFPATH 2,5". The reply is read without a
        ' Wait_ms pause.
        Dim scpi_cmd As String = "SYST:RFPATH " & SwitchNo & "," & PathNo
        Write_uController(scpi_cmd)
        OnRead()
        ' Zero padding is turned into spaces so Trim can strip it, leaving only the reply text.
        Data_Array = Data_Array.Replace(New Char() {ChrW(0)}, " ")
        Data_Array = Data_Array.Trim()

        ' An empty reply, such as when OnRead could not read, maps to DISCONNECTED.
        If (String.Equals(Data_Array, "Completed")) Then
            Return StatusEnum.STAT_SUCCESS
        ElseIf (String.Equals(Data_Array, "Hardware error!")) Then
            Return StatusEnum.HARDWARE_ERROR
        ElseIf (String.Equals(Data_Array, "Syntax error!")) Then
            Return StatusEnum.SYNTAX_ERROR
        ElseIf (String.Equals(Data_Array, "")) Then
            Return StatusEnum.DISCONNECTED
        Else
            ' Any unrecognised reply text is treated as a hardware error.
            Return StatusEnum.HARDWARE_ERROR
        End If
    End Function
    ''' <summary>
    ''' Reads the current path of one switch into PathNo. SwitchNo must be 1 or 2.
    ''' </summary>
    Public Function GetRFPath(ByVal SwitchNo As Integer, ByRef PathNo As Integer) As StatusEnum
        If (SwitchNo < 1) Or (SwitchNo > 2) Then
            Return StatusEnum.INVALID_SWITCH_NO
        End If

        If (myDeviceDetected = False) Then
            Throw New Exception("A connection to the instrument has not been established.")
        End If


        Dim scpi_cmd As String = "SYST:RFPATH " & SwitchNo & "?"
        Write_uController(scpi_cmd)
        Wait_ms(2)
        OnRead()

        Data_Array = Data_Array.Replace(New Char() {ChrW(0)}, " ")
        Data_Array = Data_Array.Trim()
        ' PathNo is 0 on every error return.
        PathNo = 0

        If (String.Equals(Data_Array, "Hardware error!")) Then
            Return StatusEnum.HARDWARE_ERROR
        ElseIf (String.Equals(Data_Array, "Syntax error!")) Then
            Return StatusEnum.SYNTAX_ERROR
        ElseIf (String.Equals(Data_Array, "")) Then
            Return StatusEnum.DISCONNECTED
        End If

        ' A successful reply must be an integer string such as "4". Other text makes CInt throw.
        PathNo = CInt(Data_Array)
        Return StatusEnum.STAT_SUCCESS
    End Function

    ''' <summary>
    ''' Sets both switches at once, and each path must be 0 to 6. Example: 3 and 0 send
    ''' "SYST:RFPATH2 3,0".
    ''' </summary>
    Public Function RFPATH2(ByVal SW1PathNo As Integer, ByVal SW2PathNo As Integer) As StatusEnum
        If (SW1PathNo < 0) Or (SW1PathNo > 6) Then
            Return StatusEnum.INVALID_SWITCH_PATH
        End If

        If (SW2PathNo < 0) Or (SW2PathNo > 6) Then
            Return StatusEnum.INVALID_SWITCH_PATH
        End If

        If (myDeviceDetected = False) Then
            Throw New Exception("A connection to the instrument has not been established.")
        End If

        Dim scpi_cmd As String = "SYST:RFPATH2 " & SW1PathNo & "," & SW2PathNo
        Write_uController(scpi_cmd)
        OnRead()
        Data_Array = Data_Array.Replace(New Char() {ChrW(0)}, " ")
        Data_Array = Data_Array.Trim()

        If (String.Equals(Data_Array, "Completed")) Then
            Return StatusEnum.STAT_SUCCESS
        ElseIf (String.Equals(Data_Array, "Hardware error!")) Then
            Return StatusEnum.HARDWARE_ERROR
        ElseIf (String.Equals(Data_Array, "Syntax error!")) Then
            Return StatusEnum.SYNTAX_ERROR
        ElseIf (String.Equals(Data_Array, "")) Then
            Return StatusEnum.DISCONNECTED
        Else
            Return StatusEnum.HARDWARE_ERROR
        End If
    End Function
    ''' <summary>
    ''' Reads both switch paths. Both outputs are reset to 0 before any error return.
    ''' </summary>
    Public Function GetRFPath2(ByRef SW1Path As Integer, ByRef SW2Path As Integer) As StatusEnum
        If (myDeviceDetected = False) Then
            Throw New Exception("A connection to the instrument has not been established.")
        End If

        Dim scpi_cmd As String = "SYST:RFPATH2?"
        Write_uController(scpi_cmd)
        Wait_ms(2)
        OnRead()

        Data_Array = Data_Array.Replace(New Char() {ChrW(0)}, " ")
        Data_Array = Data_Array.Trim()
        SW1Path = 0
        SW2Path = 0

        If (String.Equals(Data_Array, "Hardware error!")) Then
            Return StatusEnum.HARDWARE_ERROR
        ElseIf (String.Equals(Data_Array, "Syntax error!")) Then
            Return StatusEnum.SYNTAX_ERROR
        ElseIf (String.Equals(Data_Array, "")) Then
            Return StatusEnum.DISCONNECTED
        End If

        ' Expects "a,b": "3,0" gives SW1Path 3 and SW2Path 0. A reply without a comma makes
        ' parts(1) throw.
        Dim parts() As String = Split(Data_Array, ",")
        SW1Path = CInt(parts(0))
        SW2Path = CInt(parts(1))

        Return StatusEnum.STAT_SUCCESS
    End Function
    ''' <summary>
    ''' Reads the cycle count for one switch path into CycleCount, which stays 0 on error returns.
    ''' </summary>
    Public Function GetRelayCount(ByVal SwitchNo As Integer, ByVal PathNo As Integer, ByRef CycleCount As Integer) As StatusEnum
        If (SwitchNo < 1) Or (SwitchNo > 2) Then
            Return StatusEnum.INVALID_SWITCH_NO
        Else
            ' Path 0 is accepted by RFPATH but rejected here, where the range is 1 to 6.
            If (PathNo < 1) Or (PathNo > 6) Then
                Return StatusEnum.INVALID_SWITCH_PATH
            End If
        End If

        If (myDeviceDetected = False) Then
            Throw New Exception("A connection to the instrument has not been established.")
        End If

        ' Example: switch 1 and path 4 send "SYST:SWCYCLE 1,4?".
        Dim scpi_cmd As String = "SYST:SWCYCLE " & SwitchNo & "," & PathNo & "?"
        Write_uController(scpi_cmd)
        Wait_ms(1)
        OnRead()

        Data_Array = Data_Array.Replace(New Char() {ChrW(0)}, " ")
        Data_Array = Data_Array.Trim()
        CycleCount = 0

        If (String.Equals(Data_Array, "Hardware error!")) Then
            Return StatusEnum.HARDWARE_ERROR
        ElseIf (String.Equals(Data_Array, "Syntax error!")) Then
            Return StatusEnum.SYNTAX_ERROR
        ElseIf (String.Equals(Data_Array, "")) Then
            Return StatusEnum.DISCONNECTED
        End If

        CycleCount = CInt(Data_Array)
        Return StatusEnum.STAT_SUCCESS
    End Function
    ''' <summary>
    ''' Sends "SYST:MEMCLC n" for switch 1 or 2 and maps the reply the same way RFPATH does.
    ''' </summary>
    Public Function ClearRelayCount(ByVal SwitchNo As Integer) As StatusEnum
        If (SwitchNo < 1) Or (SwitchNo > 2) Then
            Return StatusEnum.INVALID_SWITCH_NO
        End If

        If (myDeviceDetected = False) Then
            Throw New Exception("A connection to the instrument has not been established.")
        End If
        Dim scpi_cmd As String = "SYST:MEMCLC " & SwitchNo
        Write_uController(scpi_cmd)
        Wait_ms(1)
        OnRead()

        Data_Array = Data_Array.Replace(New Char() {ChrW(0)}, " ")
        Data_Array = Data_Array.Trim()

        If (String.Equals(Data_Array, "Completed")) Then
            Return StatusEnum.STAT_SUCCESS
        ElseIf (String.Equals(Data_Array, "Hardware error!")) Then
            Return StatusEnum.HARDWARE_ERROR
        ElseIf (String.Equals(Data_Array, "Syntax error!")) Then
            Return StatusEnum.SYNTAX_ERROR
        ElseIf (String.Equals(Data_Array, "")) Then
            Return StatusEnum.DISCONNECTED
        Else
            Return StatusEnum.HARDWARE_ERROR
        End If
    End Function
    ''' <summary>
    ''' Sends "SYST:CYCLESTAT 1" when state is True and "SYST:CYCLESTAT 0" otherwise, then maps the
    ''' reply to a status.
    ''' </summary>
    Public Function CyclingControlState(ByVal state As Boolean) As StatusEnum
        If (myDeviceDetected = False) Then
            Throw New Exception("A connection to the instrument has not been established.")
        End If

        If (state = True) Then
            Write_uController("SYST:CYCLESTAT 1")
            Wait_ms(1)
            OnRead()
        Else
            Write_uController("SYST:CYCLESTAT 0")
            Wait_ms(1)
            OnRead()
        End If

        Data_Array = Data_Array.Replace(New Char() {ChrW(0)}, " ")
        Data_Array = Data_Array.Trim()

        If (String.Equals(Data_Array, "Completed")) Then
            Return StatusEnum.STAT_SUCCESS
        ElseIf (String.Equals(Data_Array, "Hardware error!")) Then
            Return StatusEnum.HARDWARE_ERROR
        ElseIf (String.Equals(Data_Array, "Syntax error!")) Then
            Return StatusEnum.SYNTAX_ERROR
        ElseIf (String.Equals(Data_Array, "")) Then
            Return StatusEnum.DISCONNECTED
        Else
            Return StatusEnum.HARDWARE_ERROR
        End If
    End Function
    ''' <summary>
    ''' Returns True only for the exact reply "1". Error text and an empty reply both give False.
    ''' </summary>
    Public Function GetCyclingControlState() As Boolean
        If (myDeviceDetected = False) Then
            Throw New Exception("A connection to the instrument has not been established.")
        End If

        Write_uController("SYST:CYCLESTAT?")
        Wait_ms(1)
        OnRead()

        Data_Array = Data_Array.Replace(New Char() {ChrW(0)}, " ")
        Data_Array = Data_Array.Trim()

        If (String.Equals(Data_Array, "1")) Then
            Return True
        End If

        Return False
    End Function
    ''' <summary>
    ''' Sends "SYST:INITCYCLE" and maps the reply with the same rules as the other command methods.
    ''' </summary>
    Public Function AutoCycling() As StatusEnum
        If (myDeviceDetected = False) Then
            Throw New Exception("A connection to the instrument has not been established.")
        End If

        Write_uController("SYST:INITCYCLE")
        Wait_ms(1)
        OnRead()

        Data_Array = Data_Array.Replace(New Char() {ChrW(0)}, " ")
        Data_Array = Data_Array.Trim()

        If (String.Equals(Data_Array, "Completed")) Then
            Return StatusEnum.STAT_SUCCESS
        ElseIf (String.Equals(Data_Array, "Hardware error!")) Then
            Return StatusEnum.HARDWARE_ERROR
        ElseIf (String.Equals(Data_Array, "Syntax error!")) Then
            Return StatusEnum.SYNTAX_ERROR
        ElseIf (String.Equals(Data_Array, "")) Then
            Return StatusEnum.DISCONNECTED
        Else
            Return StatusEnum.HARDWARE_ERROR
        End If
    End Function

#End Region
End Class
