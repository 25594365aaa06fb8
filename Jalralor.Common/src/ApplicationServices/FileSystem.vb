' Copies file-system facts from a Microsoft.VisualBasic.Devices.Computer into serializable
' snapshots. FileSystem builds a SpecialDirectories that holds six well-known folder paths, plus
' one DriveInfos for each drive the computer reports. Both classes read everything in their
' constructors and afterward only return the stored values, so the snapshot reflects the moment of
' construction. The parameterless constructors give the same shape with no data: a
' SpecialDirectories whose paths are all empty and an empty drive collection, neither of them
' Nothing.
Namespace ApplicationServices

    <System.Serializable()> _
    Public Class FileSystem
        Private pioSpecialDirectories As SpecialDirectories
        Private pioDrives As System.Collections.ObjectModel.Collection(Of Jalralor.Common.Devices.DriveInfos)

        Public Sub New()
            Me.pioSpecialDirectories = New SpecialDirectories
            Me.pioDrives = New System.Collections.ObjectModel.Collection(Of Jalralor.Common.Devices.DriveInfos)
        End Sub

        Public Sub New(ByVal computerInfos As Microsoft.VisualBasic.Devices.Computer)
            ' Both parts read from the same computer object, so folders and drives come from one
            ' source.
            Me.pioSpecialDirectories = New SpecialDirectories(computerInfos)
            Me.pioDrives = New System.Collections.ObjectModel.Collection(Of Jalralor.Common.Devices.DriveInfos)
            ' Drives that are not ready are still added in the order they are reported; DriveInfos
            ' then fills only the name, root and type for them.
            For Each driveinfo As System.IO.DriveInfo In computerInfos.FileSystem.Drives
                pioDrives.Add(New Jalralor.Common.Devices.DriveInfos(driveinfo))
            Next
        End Sub

        ''' <summary>
        ''' Returns the stored collection itself, not a copy, so callers that add or remove items
        ''' change this object.
        ''' </summary>
        Public ReadOnly Property Drives() As System.Collections.ObjectModel.Collection(Of Jalralor.Common.Devices.DriveInfos)
            Get
                Return Me.pioDrives
            End Get
        End Property

        Public ReadOnly Property SpecialDirectories() As SpecialDirectories
            Get
                Return Me.pioSpecialDirectories
            End Get
        End Property

    End Class

    <System.Serializable()> _
    Public Class SpecialDirectories
        ''' <summary>
        ''' Empty defaults make every path read as "" after the parameterless constructor.
        ''' </summary>
        Private pisCurrentUserApplicationData As String = ""
        Private pisDesktop As String = ""
        Private pisMyDocuments As String = ""
        Private pisProgramFiles As String = ""
        Private pisPrograms As String = ""
        Private pisTemp As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal computerInfos As Microsoft.VisualBasic.Devices.Computer)
            ' Any exception from reading a folder propagates out of the constructor, so no
            ' partially filled object is returned.
            With computerInfos.FileSystem.SpecialDirectories
                Me.pisCurrentUserApplicationData = .CurrentUserApplicationData
                Me.pisDesktop = .Desktop
                Me.pisMyDocuments = .MyDocuments
                Me.pisProgramFiles = .ProgramFiles
                Me.pisPrograms = .Programs
                Me.pisTemp = .Temp
            End With
        End Sub

        Public ReadOnly Property CurrentUserApplicationData() As String
            Get
                Return Me.pisCurrentUserApplicationData
            End Get
        End Property

        Public ReadOnly Property Desktop() As String
            Get
                Return Me.pisDesktop
            End Get
        End Property

        Public ReadOnly Property MyDocuments() As String
            Get
                Return Me.pisMyDocuments
            End Get
        End Property

        Public ReadOnly Property ProgramFiles() As String
            Get
                Return Me.pisProgramFiles
            End Get
        End Property

        Public ReadOnly Property Programs() As String
            Get
                Return Me.pisPrograms
            End Get
        End Property

        Public ReadOnly Property Temp() As String
            Get
                Return Me.pisTemp
            End Get
        End Property

    End Class
End Namespace
