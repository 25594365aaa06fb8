' Builds a serializable snapshot of the local machine from Microsoft.VisualBasic.Devices.Computer.
' Computer pairs a ComputerInfos, which holds memory figures and OS strings, with an
' ApplicationServices.FileSystem, which holds special folders and drives, and adds the machine
' name. FileSystem creates one DriveInfos for each drive; it copies a System.IO.DriveInfo and
' reads space, format and label only when the drive reports ready. Every class copies its values
' in the constructor and afterward only returns them, so figures such as free memory are as of
' construction.
Imports Jalralor.Common.Devices

Namespace Devices

    <System.Serializable()> _
    Public Class Computer
        Private pioComputerInfos As ComputerInfos
        Private pioFileSystem As Jalralor.Common.ApplicationServices.FileSystem
        Private pisName As String = ""

        Public Sub New(ByVal computer As Microsoft.VisualBasic.Devices.Computer)
            ' The nested objects are built first and Name is read last; if any earlier read
            ' throws, the constructor stops there.
            With computer
                Me.pioComputerInfos = New ComputerInfos(computer)
                Me.pioFileSystem = New Jalralor.Common.ApplicationServices.FileSystem(computer)
                Me.pisName = .Name
            End With
        End Sub
        ''' <summary>
        ''' Leaves Name as "" but still creates both nested objects, so Info and FileSystem are
        ''' never Nothing.
        ''' </summary>
        Public Sub New()
            Me.pioComputerInfos = New ComputerInfos
            Me.pioFileSystem = New Jalralor.Common.ApplicationServices.FileSystem
        End Sub

        Public ReadOnly Property Info() As ComputerInfos
            Get
                Return Me.pioComputerInfos
            End Get
        End Property
        Public ReadOnly Property FileSystem() As Jalralor.Common.ApplicationServices.FileSystem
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


    <Serializable()> _
    Public Class ComputerInfos
        ''' <summary>
        ''' The runtime reports these figures as ULong; Decimal holds the whole ULong range, up to
        ''' 18446744073709551615, without overflow, while Long could not.
        ''' </summary>
        Private pilAvailablePhysicalMemory, pilAvailableVirtualMemory, pilTotalPhysicalMemory, pilTotalVirtualMemory As Decimal
        Private pisOSPlatform As String = ""
        Private pisOSVersion As String = ""
        Public Sub New()
        End Sub
        Public Sub New(ByVal computer As Microsoft.VisualBasic.Devices.Computer)
            With computer.Info
                ' Available figures change constantly; each is one reading taken at this moment
                ' and is never refreshed.
                pilAvailablePhysicalMemory = .AvailablePhysicalMemory
                pilAvailableVirtualMemory = .AvailableVirtualMemory
                pisOSPlatform = .OSPlatform
                pisOSVersion = .OSVersion
                pilTotalPhysicalMemory = .TotalPhysicalMemory
                pilTotalVirtualMemory = .TotalVirtualMemory
            End With
        End Sub

        Public ReadOnly Property AvailablePhysicalMemory() As Decimal
            Get
                Return pilAvailablePhysicalMemory
            End Get
        End Property

        Public ReadOnly Property AvailableVirtualMemory() As Decimal
            Get
                Return pilAvailableVirtualMemory
            End Get
        End Property

        Public ReadOnly Property TotalPhysicalMemory() As Decimal
            Get
                Return pilTotalPhysicalMemory
            End Get
        End Property

        Public ReadOnly Property TotalVirtualMemory() As Decimal
            Get
                Return pilTotalVirtualMemory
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

    End Class

    <Serializable()> _
    Public Class DriveInfos
        ''' <summary>
        ''' A drive that is not ready leaves these at 0, so a 0 cannot tell an empty drive from an
        ''' unready one; check IsReady first.
        ''' </summary>
        Private pilAvailableFreeSpace, pilTotalFreeSpace, pilTotalSize As Long
        Private pisDriveFormat As String = ""
        Private pieDriveType As System.IO.DriveType
        Private pibIsReady As Boolean
        Private pisName As String = ""
        Private pisRootDirectory As String = ""
        Private pisVolumeLabel As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal driveInfos As System.IO.DriveInfo)
            With driveInfos
                ' Reading DriveFormat, the space figures or VolumeLabel on a drive that is not
                ' ready raises an IOException, so they are read only in this branch.
                If .IsReady Then
                    Me.pilAvailableFreeSpace = .AvailableFreeSpace
                    Me.pisDriveFormat = .DriveFormat
                    Me.pieDriveType = .DriveType
                    ' This is the only assignment, so IsReady is True only for drives that were
                    ' ready when checked here; the other branch leaves it False.
                    Me.pibIsReady = .IsReady
                    Me.pisName = .Name
                    ' Stores the root as a full path string, so the snapshot holds no live
                    ' DirectoryInfo.
                    Me.pisRootDirectory = .RootDirectory.FullName
                    ' TotalFreeSpace ignores per-user disk quotas and AvailableFreeSpace honors
                    ' them, so the available figure can be the smaller one.
                    Me.pilTotalFreeSpace = .TotalFreeSpace
                    Me.pilTotalSize = .TotalSize
                    Me.pisVolumeLabel = .VolumeLabel
                Else
                    ' Name, root and type need no media, so they are safe on an unready drive; for
                    ' example, an empty optical drive "D:\" gives Name and RootDirectory "D:\",
                    ' type CDRom, sizes 0, format and label "".
                    Me.pisName = .Name
                    Me.pisRootDirectory = .RootDirectory.FullName
                    Me.pieDriveType = .DriveType
                End If
            End With
        End Sub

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

        Public ReadOnly Property DriveType() As System.IO.DriveType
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

    End Class

End Namespace
