''
' LoadData on the list beside the program and on lists that it must refuse
Public Class DriverDisksTests
    ''' <summary>
    ''' Passes the form's resource lookup, so error texts match what the tests compare against; the
    ''' model comes back through the ByRef argument.
    ''' </summary>
    Private Shared Function Load(ByVal disks As DriverDisks, ByVal maxDisks As Byte, ByVal folder As String, ByRef model As String) As String
        Return disks.LoadData(maxDisks, folder, model, AddressOf frmMain.GetUserString)
    End Function

    <Fact>
    Public Sub LoadsEveryDiskOfTheShippedList()
        Dim disks As New DriverDisks
        Dim model As String = Nothing
        ' A list that loads gives Nothing, not an error text.
        Assert.Null(Load(disks, 10, AppDomain.CurrentDomain.BaseDirectory, model))
        Assert.Equal("S100 server", model)
        Assert.Equal(2, disks.Count)
        Assert.Equal("RAIDDRV", disks(1).VolumeLabel)
        Assert.Equal("raiddsk1", disks(1).TagFile)
        Assert.Equal("txtsetup.oem", disks(1).TxtSetupFile)
        Assert.Equal(New String() {"drivers/net", "drivers/common"}, disks(2).GetFolders)
    End Sub

    <Fact>
    Public Sub RefusesABrokenListAndTooManyDisks()
        Dim model As String = Nothing
        ' A fresh temporary folder holds a damaged copy of disks.xml, so the list beside the
        ' program stays untouched.
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Try
            ' No vollabel: the DTD beside the disks refuses it
            File.WriteAllText(Path.Combine(folder, "disks.xml"), File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "disks.xml")).Replace("<vollabel>NETDRV</vollabel>", ""))
            ' Only the text before the first placeholder is compared, since the reason filled into
            ' it varies.
            Assert.StartsWith(frmMain.GetUserString("Err_Internal_ParamReason").Split("{"c)(0), Load(New DriverDisks, 10, folder, model))
        Finally
            Directory.Delete(folder, True)
        End Try

        ' The shipped list has two disks, so a limit of 1 is exceeded.
        Assert.Equal(frmMain.GetUserString("Err_Internal_TooManyElements"), Load(New DriverDisks, 1, AppDomain.CurrentDomain.BaseDirectory, model))
    End Sub
End Class
