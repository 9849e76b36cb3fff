Imports System.Runtime.InteropServices

''' <summary>
''' Finds the device paths of the present interfaces of a device class through setupapi.dll.
''' </summary>
Public Class DeviceManagement

#Region "Constants and structures"
    Private Const DIGCF_PRESENT As Int32 = &H2
    Private Const DIGCF_DEVICEINTERFACE As Int32 = &H10

    <StructLayout(LayoutKind.Sequential)>
    Private Structure SP_DEVICE_INTERFACE_DATA
        Public cbSize As Int32
        Public InterfaceClassGuid As Guid
        Public Flags As Int32
        Public Reserved As IntPtr
    End Structure
#End Region

#Region "setupapi.dll"
    <DllImport("setupapi.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function SetupDiGetClassDevs(ByRef ClassGuid As Guid, ByVal Enumerator As IntPtr, ByVal hwndParent As IntPtr, ByVal Flags As Int32) As IntPtr
    End Function

    <DllImport("setupapi.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function SetupDiEnumDeviceInterfaces(ByVal DeviceInfoSet As IntPtr, ByVal DeviceInfoData As IntPtr, ByRef InterfaceClassGuid As Guid, ByVal MemberIndex As Int32, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA) As Boolean
    End Function

    <DllImport("setupapi.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function SetupDiGetDeviceInterfaceDetail(ByVal DeviceInfoSet As IntPtr, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, ByVal DeviceInterfaceDetailData As IntPtr, ByVal DeviceInterfaceDetailDataSize As Int32, ByRef RequiredSize As Int32, ByVal DeviceInfoData As IntPtr) As Boolean
    End Function

    <DllImport("setupapi.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function SetupDiDestroyDeviceInfoList(ByVal DeviceInfoSet As IntPtr) As Boolean
    End Function
#End Region

    ''' <summary>
    ''' Puts the device path of each present interface of the class myGuid into devicePathName,
    ''' from index 0 on, as many as the array holds. Returns True if any was found.
    ''' </summary>
    Public Function FindDeviceFromGuid(ByVal myGuid As Guid, ByVal devicePathName() As String) As Boolean
        Dim deviceFound As Boolean = False
        Dim memberIndex As Int32 = 0
        Dim bufferSize As Int32
        Dim detailDataBuffer As IntPtr
        Dim deviceInterfaceData As New SP_DEVICE_INTERFACE_DATA
        Dim deviceInfoSet As IntPtr = SetupDiGetClassDevs(myGuid, IntPtr.Zero, IntPtr.Zero, DIGCF_PRESENT Or DIGCF_DEVICEINTERFACE)

        deviceInterfaceData.cbSize = Marshal.SizeOf(deviceInterfaceData)
        Try
            Do While memberIndex < devicePathName.Length AndAlso SetupDiEnumDeviceInterfaces(deviceInfoSet, IntPtr.Zero, myGuid, memberIndex, deviceInterfaceData)
                ' The first call only reports the size that the detail data needs.
                bufferSize = 0
                SetupDiGetDeviceInterfaceDetail(deviceInfoSet, deviceInterfaceData, IntPtr.Zero, 0, bufferSize, IntPtr.Zero)

                detailDataBuffer = Marshal.AllocHGlobal(bufferSize)
                Try
                    ' cbSize is the size of SP_DEVICE_INTERFACE_DETAIL_DATA: a DWORD and one
                    ' character, padded to 8 bytes on 64-bit Windows. The path starts at byte 4.
                    Marshal.WriteInt32(detailDataBuffer, If(IntPtr.Size = 4, 4 + Marshal.SystemDefaultCharSize, 8))
                    If SetupDiGetDeviceInterfaceDetail(deviceInfoSet, deviceInterfaceData, detailDataBuffer, bufferSize, bufferSize, IntPtr.Zero) Then
                        devicePathName(memberIndex) = Marshal.PtrToStringAuto(IntPtr.Add(detailDataBuffer, 4))
                        deviceFound = True
                    End If
                Finally
                    Marshal.FreeHGlobal(detailDataBuffer)
                End Try
                memberIndex = memberIndex + 1
            Loop
        Finally
            SetupDiDestroyDeviceInfoList(deviceInfoSet)
        End Try

        Return deviceFound
    End Function

End Class
