''
' STAND-IN, compiled in only off Windows: it answers for WMI and the floppy drive, which this machine
' lacks (under Mono, GetObject("winmgmts:...") fails in Marshal.BindToMoniker).
' GetObject shadows the Visual Basic runtime's for utils: its ExecQuery lists the machine's drives
' (DriveInfo.GetDrives(), whose DriveType numbers are those of Win32_LogicalDisk) and, as the floppy
' drive A:, a folder named "A:" in the current directory when there is one. Format empties that
' folder and keeps the label, which VolumeName gives back.
Public Module WmiStandIn
    Private Const FLOPPY_DRIVE As String = "A:"

    Private FloppyLabel_ As String

    Public Function GetObject(ByVal PathName As String) As Object
        Return New WmiService
    End Function

    Public Class WmiService
        ''
        ' Win32_LogicalDisk and Win32_Volume, the classes after FROM, both list the drives
        Public Function ExecQuery(ByVal query As String) As Object
            Dim drives As New List(Of Drive)
            Dim strClass As String = Split(Mid(query, InStr(UCase(query), " FROM ") + 6))(0)

            If strClass = "Win32_LogicalDisk" Or strClass = "Win32_Volume" Then
                For Each d As DriveInfo In DriveInfo.GetDrives()
                    drives.Add(New Drive(d.Name, d.DriveType, d))
                Next
                If Directory.Exists(FLOPPY_DRIVE) Then
                    drives.Add(New Drive(FLOPPY_DRIVE, DriveType.Removable, Nothing))
                End If
            End If
            Return drives
        End Function
    End Class

    Public Class Drive
        Public ReadOnly DeviceID As String
        Public ReadOnly DriveLetter As String
        Public ReadOnly DriveType As Integer
        Private ReadOnly Info_ As DriveInfo                 ' Nothing for the floppy drive

        Public Sub New(ByVal name As String, ByVal type As Integer, ByVal info As DriveInfo)
            DeviceID = name
            DriveLetter = name
            DriveType = type
            Info_ = info
        End Sub

        Public ReadOnly Property VolumeName() As String
            Get
                Return If(Info_ Is Nothing, FloppyLabel_, Info_.VolumeLabel)
            End Get
        End Property

        ''
        ' Empties the floppy folder and keeps the label; 0 is success. Other drives are not written (5,
        ' access denied).
        Public Function Format(ByVal fileSystem As String, ByVal quickFormat As Boolean, ByVal clusterSize As Integer, ByVal label As String, ByVal enableCompression As Boolean) As Integer
            If Info_ IsNot Nothing Then
                Return 5
            End If
            For Each entry As FileSystemInfo In New DirectoryInfo(FLOPPY_DRIVE).GetFileSystemInfos()
                If TypeOf entry Is DirectoryInfo Then
                    CType(entry, DirectoryInfo).Delete(True)
                Else
                    entry.Delete()
                End If
            Next
            FloppyLabel_ = label
            Return 0
        End Function
    End Class
End Module
