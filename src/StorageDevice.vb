''' <summary>
''' Represents a physical storage device as a DeviceBase whose text properties come from stored
''' fields and whose size comes from the base class. Open records the device path before passing
''' everything to OpenDevice. Details then formats that path together with vendor and model using a
''' per-platform template. The setters on Details, DisplayName and KindName each throw, so these
''' values cannot be assigned by callers. The device never reports itself as a directory and reports
''' no image format.
''' </summary>
Friend NotInheritable Class StorageDevice
    Inherits DeviceBase

    Private _devicePath As String
    Private _attached As Boolean = False
    ''' <summary>
    ''' All four text fields start from the same string table entry.
    ''' </summary>
    Private _displayName As String = StringTable.bea(2078605356)
    Private _vendor As String = StringTable.bea(2078605356)
    Private _model As String = StringTable.bea(2078605356)
    Private _description As String = StringTable.bea(2078605356)
    Private _mediaKind As Byte = 0
    Private _index As Integer = 0

    Private ReadOnly _handles As New List(Of IntPtr)


    Public Overrides Property Details As String
        Get
        ' The Windows and Linux branches differ only in the format template; both get the device
        ' path and the vendor and model joined by the same separator entry.
        Select Case PlatformFiles._platform
            Case PlatformFiles.PlatformKind.Windows
                'present partition properties for windows
                Details = String.Format(StringTable.bea(2078646782), _devicePath, _vendor + StringTable.bea(2078611283) + _model)
            Case PlatformFiles.PlatformKind.Linux
                'present partition properties for linux
                Details = String.Format(StringTable.bea(2078646753), _devicePath, _vendor + StringTable.bea(2078611283) + _model)
            Case Else
                Throw New Utilities.UnsupportedPlatformException
        End Select
        End Get
        Set(ByVal value As String)
        Throw New InvalidOperationException(StringTable.bea(2078646736))    'DO NOT try to set the device file names here
        End Set
    End Property

    Protected Overrides ReadOnly Property ShortKindName As String
        Get
        Return StringTable.bea(2078646575)
        End Get
    End Property

    Public Overrides Property DisplayName As String
        Get
        DisplayName = _displayName
        End Get
        Set(ByVal value As String)
        Throw New InvalidOperationException
        End Set
    End Property

    Friend Overrides ReadOnly Property Summary As String
        Get
        Summary = String.Format(StringTable.bea(2078646547), thePath)
        End Get
    End Property

    Public Overrides Property KindName As String
        Get
        ' Vendor and model are trimmed here, unlike in Details, where they are joined untrimmed.
        KindName = String.Format(StringTable.bea(2078619176), _vendor.Trim, _model.Trim)
        End Get
        Set(ByVal value As String)
        Throw New NotSupportedException
        End Set
    End Property

    Friend Overrides Sub FillDetailsView(ByVal list As ListView)
        Call FillDeviceDetails(list)  'a physical partition cannot have further levels of trees
    End Sub

    Friend Overrides ReadOnly Property ImageType As Kernel32Methods.MediaKind
        Get
        ImageType = CType(_mediaKind, Kernel32Methods.MediaKind)
        End Get
    End Property

    Friend Overrides Sub Open(ByVal devicePath As String, ByVal mode As DiskImage.EntryType, ByVal context As DiskImage.IoContext, ByVal size As Long, ByVal parent As DiskImage)
        ' The path is stored before OpenDevice runs, so it is kept even if that call throws.
        _devicePath = devicePath
        Call OpenDevice(devicePath, mode, context, size, parent)
    End Sub

    Friend Overrides ReadOnly Property UncompressedSize As Int64
        Get
        ' The uncompressed size is the base class DeviceCapacity, with no separate computation
        ' here.
        UncompressedSize = DeviceCapacity
        End Get
    End Property

    Friend Function IsAttached() As Boolean
        IsAttached = _attached
    End Function

    Friend Overrides ReadOnly Property FormatKind As DiskImage.ImageFormat
        Get
        Return DiskImage.ImageFormat.None
        End Get
    End Property

    Friend Overrides Function IsDirectory() As Boolean
        Return False
    End Function

End Class
