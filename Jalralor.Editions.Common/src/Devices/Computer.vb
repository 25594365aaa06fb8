' Captures a serializable snapshot of machine details from the Visual Basic My.Computer object
' model and from System.IO.DriveInfo. Computer bundles three things built from the same source
' computer: a ComputerInfos memory and OS snapshot, a FileSystem wrapper and the machine name.
' ComputerInfos and DriveInfos copy each value once in their constructors and expose it only
' through read-only properties, so nothing is refreshed after construction. The parameterless
' constructors build instances without a source, leaving numbers at zero and strings empty.
Namespace Devices

    <System.Serializable()> _
    Public Class Computer
        ''' <summary>
        ''' Assigned in both constructors, so Info is never Nothing after construction.
        ''' </summary>
        Private pioComputerInfos As ComputerInfos
        Private pioFileSystem As Jalralor.Editions.Common.ApplicationServices.FileSystem
        ''' <summary>
        ''' Stays empty with the parameterless constructor, because only the other constructor
        ''' assigns it.
        ''' </summary>
        Private pisName As String = ""

        Public Sub New(ByVal computer As Microsoft.VisualBasic.Devices.Computer)
            With computer
                ' The whole computer object is passed rather than its Info, because ComputerInfos
                ' reads computer.Info itself.
                Me.pioComputerInfos = New ComputerInfos(computer)
                Me.pioFileSystem = New Jalralor.Editions.Common.ApplicationServices.FileSystem(computer)
                Me.pisName = .Name
            End With
        End Sub
        Public Sub New()
            Me.pioComputerInfos = New ComputerInfos
            Me.pioFileSystem = New Jalralor.Editions.Common.ApplicationServices.FileSystem
        End Sub

        Public ReadOnly Property Info() As ComputerInfos
            Get
                Return Me.pioComputerInfos
            End Get
        End Property
        Public ReadOnly Property FileSystem() As Jalralor.Editions.Common.ApplicationServices.FileSystem
            Get
                Return Me.pioFileSystem
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return Me.pisName
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Holds memory amounts and OS identification copied once from computer.Info; the figures are
    ''' the values at construction time and do not follow later changes in memory use.
    ''' </summary>
    <Serializable()> _
    Public Class ComputerInfos

#Region " Attributes "

        ''' <summary>
        ''' Memory fields are Decimal because the source values are unsigned 64-bit and Decimal
        ''' holds the full ULong range exactly, e.g. 8589934592 bytes (8 GiB) converts with no loss
        ''' or overflow.
        ''' </summary>
        Private pilAvailablePhysicalMemory As Decimal
        Private pilAvailableVirtualMemory As Decimal
        Private pilTotalPhysicalMemory As Decimal
        Private pilTotalVirtualMemory As Decimal
        Private pisOSPlatform As String = ""
        Private pisOSVersion As String = ""

#End Region

#Region " Properties "

        Public ReadOnly Property AvailablePhysicalMemory() As Decimal
            Get
                Return Me.pilAvailablePhysicalMemory
            End Get
        End Property

        Public ReadOnly Property AvailableVirtualMemory() As Decimal
            Get
                Return Me.pilAvailableVirtualMemory
            End Get
        End Property

        Public ReadOnly Property TotalPhysicalMemory() As Decimal
            Get
                Return Me.pilTotalPhysicalMemory
            End Get
        End Property

        Public ReadOnly Property TotalVirtualMemory() As Decimal
            Get
                Return Me.pilTotalVirtualMemory
            End Get
        End Property

        Public ReadOnly Property OSPlatform() As String
            Get
                Return Me.pisOSPlatform
            End Get
        End Property

        Public ReadOnly Property OSVersion() As String
            Get
                Return Me.pisOSVersion
            End Get
        End Property

#End Region

#Region " New "

        ''' <summary>
        ''' Leaves all four memory values at 0 and both OS strings empty.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal computer As Microsoft.VisualBasic.Devices.Computer)
            With computer.Info
                Me.pilAvailablePhysicalMemory = CDec(.AvailablePhysicalMemory)
                Me.pilAvailableVirtualMemory = CDec(.AvailableVirtualMemory)
                Me.pisOSPlatform = .OSPlatform
                Me.pisOSVersion = .OSVersion
                Me.pilTotalPhysicalMemory = CDec(.TotalPhysicalMemory)
                Me.pilTotalVirtualMemory = CDec(.TotalVirtualMemory)
            End With
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Snapshot of one System.IO.DriveInfo; for a drive that is not ready only its identifying
    ''' values are filled in.
    ''' </summary>
    <Serializable()> _
    Public Class DriveInfos

#Region " Attributes "

        Private pilAvailableFreeSpace As Long
        Private pisDriveFormat As String = ""
        Private pieDriveType As IO.DriveType
        Private pibIsReady As Boolean
        Private pisName As String = ""
        Private pisRootDirectory As String = ""
        Private pilTotalFreeSpace As Long
        Private pilTotalSize As Long
        Private pisVolumeLabel As String = ""

#End Region

#Region " Properties "

        Public ReadOnly Property AvailableFreeSpace() As Long
            Get
                Return Me.pilAvailableFreeSpace
            End Get
        End Property

        Public ReadOnly Property DriveFormat() As String
            Get
                Return Me.pisDriveFormat
            End Get
        End Property

        Public ReadOnly Property DriveType() As IO.DriveType
            Get
                Return Me.pieDriveType
            End Get
        End Property

        Public ReadOnly Property IsReady() As Boolean
            Get
                Return Me.pibIsReady
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return Me.pisName
            End Get
        End Property

        Public ReadOnly Property RootDirectory() As String
            Get
                Return Me.pisRootDirectory
            End Get
        End Property

        Public ReadOnly Property TotalFreeSpace() As Long
            Get
                Return Me.pilTotalFreeSpace
            End Get
        End Property

        Public ReadOnly Property TotalSize() As Long
            Get
                Return Me.pilTotalSize
            End Get
        End Property

        Public ReadOnly Property VolumeLabel() As String
            Get
                Return Me.pisVolumeLabel
            End Get
        End Property

#End Region

#Region " New "

        Public Sub New()
        End Sub

        Public Sub New(ByVal driveInfos As System.IO.DriveInfo)
            With driveInfos
                If .IsReady Then
                    Me.pilAvailableFreeSpace = .AvailableFreeSpace
                    Me.pisDriveFormat = .DriveFormat
                    Me.pieDriveType = .DriveType
                    ' Reached only when IsReady was True a line earlier, so in this branch the
                    ' stored flag comes from a ready drive.
                    Me.pibIsReady = .IsReady
                    Me.pisName = .Name
                    ' Stored as a full path string, e.g. "C:\" for drive C, instead of keeping the
                    ' DirectoryInfo object.
                    Me.pisRootDirectory = .RootDirectory.FullName
                    Me.pilTotalFreeSpace = .TotalFreeSpace
                    Me.pilTotalSize = .TotalSize
                    Me.pisVolumeLabel = .VolumeLabel
                Else
                    'Dans le cas d'un drive non prêt (options possibles en attente de l'utilisateur sans quoi on a une exception)
                    Me.pisName = .Name
                    ' For a not-ready drive, AvailableFreeSpace, TotalFreeSpace and TotalSize stay
                    ' 0, DriveFormat and VolumeLabel stay empty and IsReady stays False, so
                    ' callers must check IsReady before treating those zero sizes as real.
                    Me.pisRootDirectory = .RootDirectory.FullName
                    Me.pieDriveType = .DriveType
                End If
            End With
        End Sub

#End Region

    End Class

End Namespace
