Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices

''' <summary>
''' Reads a HID device's attributes, strings and report capabilities through hid.dll.
''' </summary>
Public Class Hid

#Region "Structures"
    ''' <summary>
    ''' Size must be set to the structure's size before HidD_GetAttributes is called.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure HIDD_ATTRIBUTES
        Public Size As Int32
        Public VendorID As UInt16
        Public ProductID As UInt16
        Public VersionNumber As UInt16
    End Structure

    ''' <summary>
    ''' Report lengths include the report ID byte.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure HIDP_CAPS
        Public Usage As UInt16
        Public UsagePage As UInt16
        Public InputReportByteLength As UInt16
        Public OutputReportByteLength As UInt16
        Public FeatureReportByteLength As UInt16
        ''' <summary>
        ''' The 17 reserved words are held inline so that each count field below sits at its native
        ''' offset. Changing SizeConst shifts all of them and corrupts what HidP_GetCaps writes.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=17)>
        Public Reserved() As UInt16
        Public NumberLinkCollectionNodes As UInt16
        Public NumberInputButtonCaps As UInt16
        Public NumberInputValueCaps As UInt16
        Public NumberInputDataIndices As UInt16
        Public NumberOutputButtonCaps As UInt16
        Public NumberOutputValueCaps As UInt16
        Public NumberOutputDataIndices As UInt16
        Public NumberFeatureButtonCaps As UInt16
        Public NumberFeatureValueCaps As UInt16
        Public NumberFeatureDataIndices As UInt16
    End Structure
#End Region

#Region "Allocations"
    ''' <summary>
    ''' No method in this class fills these fields; GetDeviceCapabilities returns its result instead
    ''' of storing it here.
    ''' </summary>
    Public DeviceAttributes As HIDD_ATTRIBUTES
    Public Capabilities As HIDP_CAPS
    ''' <summary>
    ''' HidP_GetCaps reports success with this status code rather than a Boolean, so its return
    ''' value is compared with it.
    ''' </summary>
    Private Const HIDP_STATUS_SUCCESS As Int32 = &H110000
#End Region

#Region "hid.dll"
    ''' <summary>
    ''' This gives the device interface class GUID of HID devices, which FindDeviceFromGuid can take
    ''' to list their device paths.
    ''' </summary>
    <DllImport("hid.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Sub HidD_GetHidGuid(ByRef HidGuid As Guid)
    End Sub

    ''' <summary>
    ''' It returns a one-byte BOOLEAN, hence the U1 marshalling. Attributes.Size must be set by the
    ''' caller before the call.
    ''' </summary>
    <DllImport("hid.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function HidD_GetAttributes(ByVal HidDeviceObject As SafeFileHandle, ByRef Attributes As HIDD_ATTRIBUTES) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    ''' <summary>
    ''' The caller owns Buffer. BufferLength is in bytes, and the string written is in wide
    ''' characters.
    ''' </summary>
    <DllImport("hid.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function HidD_GetSerialNumberString(ByVal HidDeviceObject As SafeFileHandle, ByVal Buffer As IntPtr, ByVal BufferLength As Int32) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    <DllImport("hid.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function HidD_GetProductString(ByVal HidDeviceObject As SafeFileHandle, ByVal Buffer As IntPtr, ByVal BufferLength As Int32) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    ''' <summary>
    ''' hid.dll allocates the preparsed data, and it must be released with HidD_FreePreparsedData
    ''' once HidP_GetCaps has read it.
    ''' </summary>
    <DllImport("hid.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function HidD_GetPreparsedData(ByVal HidDeviceObject As SafeFileHandle, ByRef PreparsedData As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    <DllImport("hid.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function HidD_FreePreparsedData(ByVal PreparsedData As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    <DllImport("hid.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function HidP_GetCaps(ByVal PreparsedData As IntPtr, ByRef Capabilities As HIDP_CAPS) As Int32
    End Function

    <DllImport("hid.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function HidD_GetNumInputBuffers(ByVal HidDeviceObject As SafeFileHandle, ByRef NumberBuffers As Int32) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    <DllImport("hid.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function HidD_FlushQueue(ByVal HidDeviceObject As SafeFileHandle) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function
#End Region

    ''' <summary>
    ''' Reads the report lengths and usage of an open device. A device whose capabilities cannot
    ''' be read gives zero lengths.
    ''' </summary>
    Public Function GetDeviceCapabilities(ByVal hidHandle As SafeFileHandle) As HIDP_CAPS
        Dim preparsedData As IntPtr
        Dim caps As New HIDP_CAPS

        ' If the preparsed data cannot be had, caps stays a fresh structure: all lengths are zero
        ' and Reserved is left Nothing.
        If HidD_GetPreparsedData(hidHandle, preparsedData) Then
            If HidP_GetCaps(preparsedData, caps) <> HIDP_STATUS_SUCCESS Then
                ' This discards whatever a failed call wrote, so a failure always yields zero
                ' lengths.
                caps = New HIDP_CAPS
            End If
            ' The data is freed after either outcome of HidP_GetCaps, and only when
            ' HidD_GetPreparsedData succeeded, since otherwise there is nothing to free.
            HidD_FreePreparsedData(preparsedData)
        End If

        Return caps
    End Function

    ''' <summary>
    ''' Describes the top-level collection, for example "usage page &amp;HFF00, usage &amp;H1".
    ''' </summary>
    Public Function GetHidUsage(ByVal MyCapabilities As HIDP_CAPS) As String
        ' Hex writes no leading zeros: UsagePage 12 and Usage 5 give "usage page &HC, usage &H5".
        Return "usage page &H" & Hex(MyCapabilities.UsagePage) & ", usage &H" & Hex(MyCapabilities.Usage)
    End Function

    Public Function GetNumberOfInputBuffers(ByVal hidDeviceObject As SafeFileHandle, ByRef numberOfInputBuffers As Int32) As Boolean
        ' The driver's count of input report buffers comes back through the ByRef argument, and
        ' the result is False if the query fails.
        Return HidD_GetNumInputBuffers(hidDeviceObject, numberOfInputBuffers)
    End Function

    ''' <summary>
    ''' Drops the input reports that the device has queued and nobody has read yet.
    ''' </summary>
    Public Function FlushQueue(ByVal hidHandle As SafeFileHandle) As Boolean
        ' The result is False when hid.dll refuses the flush.
        Return HidD_FlushQueue(hidHandle)
    End Function

End Class
