' The forms share the current directory, where the stand-in floppy drive A: is looked for
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''
' Drives frmMain through its buttons, as a user does, from the disks.xml beside the program
Public Class WizardTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own empty folder.
    ''' </summary>
    Private ReadOnly Folder_ As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    ''' <summary>
    ''' Once this folder is created, the wizard finds it as the floppy drive A:.
    ''' </summary>
    Private ReadOnly Floppy_ As String = Path.Combine(Folder_, "A:")

    Public Sub New()
        ' The current directory is process-wide, which is why parallel test runs are turned off
        ' for the assembly.
        Environment.CurrentDirectory = Folder_
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Leaves Folder_ before deleting it, so the folder being removed is no longer the current
        ' directory.
        Environment.CurrentDirectory = Path.GetTempPath()
        Directory.Delete(Folder_, True)
    End Sub

    ''' <summary>
    ''' The first click leaves Welcome for Selection. Indexes count from 0, so 0 ticks Disks_(1). A
    ''' second click leaves Selection unless Selection is the target. For example,
    ''' StartAt(RetryFloppy, 0, 1) with no A: folder yet lands on RetryFloppy.
    ''' </summary>
    Private Function StartAt(ByVal state As States, ByVal ParamArray ticked() As Integer) As frmMain
        Dim form As New frmMain
        form.Show()
        form.btnNext.PerformClick()
        For Each i As Integer In ticked
            form.lstDisks.SetItemChecked(i, True)
        Next
        If state <> States.Selection Then form.btnNext.PerformClick()
        Assert.Equal(state, form.StateInfo_.CurrentState)
        Return form
    End Function

    <Fact>
    Public Sub StartsOnWelcomeNamingTheModel()
        Dim form As New frmMain
        form.Show()
        Assert.Equal(States.Welcome, form.StateInfo_.CurrentState)
        ' The model read from the shipped list appears on the Welcome page.
        Assert.Contains("S100 server", form.lblText.Text)
        form.Close()
    End Sub

    <Fact>
    Public Sub MissingDiskListEndsOnFinishCancelWithItsError()
        Dim list As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "disks.xml")
        ' Moving the list away makes loading fail; Finally puts it back for the other tests.
        File.Move(list, list & ".away")
        Try
            Dim form As New frmMain
            form.Show()
            Assert.Equal(States.FinishCancel, form.StateInfo_.CurrentState)
            Assert.Contains(frmMain.GetUserString("Err_Internal_ParamReason").Split("{"c)(0), form.lblText.Text)
            form.Close()
        Finally
            File.Move(list & ".away", list)
        End Try
    End Sub

    <Fact>
    Public Sub SelectionListsTheDisksAndNeedsOneTicked()
        Dim form As frmMain = StartAt(States.Selection)
        Assert.Equal(New Object() {"RAID Controller Driver", "Network Adapter Driver"}, form.lstDisks.Items.Cast(Of Object)())
        ' List index 1 maps to Disks_(2).
        form.lstDisks.SelectedIndex = 1
        Assert.Equal(form.Disks_(2).Description, form.lblDescription.Text)

        ' Nothing is ticked yet, so Next stays on Selection with an error.
        form.btnNext.PerformClick()
        Assert.Equal(States.Selection, form.StateInfo_.CurrentState)
        Assert.Equal(frmMain.GetUserString("Err_NothingSelected"), form.lblText.Text)

        form.lstDisks.SetItemChecked(1, True)
        Assert.True(form.Disks_(2).Selected)
        Assert.False(form.Disks_(1).Selected)
        form.Close()
    End Sub

    <Fact>
    Public Sub MakesEachTickedDiskInTurnThenFinishes()
        Dim form As frmMain = StartAt(States.RetryFloppy, 0, 1)
        ' Still no A: folder, so Next shows RetryFloppy again.
        form.btnNext.PerformClick()
        Assert.Equal(States.RetryFloppy, form.StateInfo_.CurrentState)
        Directory.CreateDirectory(Floppy_)
        ' old.txt must not survive the format; the listing below leaves it out.
        File.WriteAllText(Path.Combine(Floppy_, "old.txt"), "old")
        form.btnNext.PerformClick()
        Assert.Equal(States.InsertFirstFloppy, form.StateInfo_.CurrentState)
        Assert.Contains("RAID Controller Driver", form.lblText.Text)

        ' One click runs the format and the copy and stops on LabelFloppy.
        form.btnNext.PerformClick()
        Assert.Equal(States.LabelFloppy, form.StateInfo_.CurrentState)
        Assert.Equal(New String() {"raiddsk1", "txtsetup.oem", Path.Combine("w2k", "raid.inf")}, FloppyFiles())

        form.btnNext.PerformClick()
        Assert.Equal(States.InsertNextFloppy, form.StateInfo_.CurrentState)
        Assert.Equal(2, form.StateInfo_.SelectedDisk.DiskNumber)
        form.btnNext.PerformClick()
        Assert.Equal(States.LabelFloppy, form.StateInfo_.CurrentState)
        Assert.Contains("Network Adapter Driver", form.lblText.Text)
        Assert.Equal(New String() {"net.inf", "readme.txt"}, FloppyFiles())
        Dim volumeName As String = Nothing
        ' Reads A:'s volume name back through the same drive query, to show that the format set it
        ' from the disk's volume label.
        For Each drive As Object In GetObject("winmgmts:").ExecQuery("SELECT * FROM Win32_LogicalDisk")
            If drive.DeviceID = "A:" Then volumeName = drive.VolumeName
        Next
        Assert.Equal("NETDRV", volumeName)

        form.btnNext.PerformClick()
        ' After the last ticked disk, Next finds no further disk and finishes.
        EndsOnAndCloses(form, States.Finish)
    End Sub

    <Fact>
    Public Sub FailedWriteIsTriedAgainOnNext()
        Directory.CreateDirectory(Floppy_)
        Dim form As frmMain = StartAt(States.InsertFirstFloppy, 0)
        ' With A: gone, the format fails. Next then returns to FormatFloppy and formats again.
        Directory.Delete(Floppy_)
        form.btnNext.PerformClick()
        Assert.Equal(States.CopyDataToFloppyFailed, form.StateInfo_.CurrentState)
        Assert.Contains(frmMain.GetUserString("Err_FormatFailed"), form.lblText.Text)

        Directory.CreateDirectory(Floppy_)
        ' GetFolders hands back the disk's own array, so this element change makes the copy fail
        ' after a successful format.
        form.Disks_(1).GetFolders(0) = "no such folder"
        form.btnNext.PerformClick()
        Assert.Equal(States.CopyDataToFloppyFailed, form.StateInfo_.CurrentState)
        Assert.Equal(States.CopyDataToFloppy_InsertFirstFloppy, form.StateInfo_.PreviousState)

        ' Next copies again, without formatting again
        form.Disks_(1).GetFolders(0) = "drivers/raid"
        ' This file survives the next click, which proves the retry copies without formatting.
        File.WriteAllText(Path.Combine(Floppy_, "kept.txt"), "kept")
        form.btnNext.PerformClick()
        Assert.Equal(States.LabelFloppy, form.StateInfo_.CurrentState)
        Assert.Equal(New String() {"kept.txt", "raiddsk1", "txtsetup.oem", Path.Combine("w2k", "raid.inf")}, FloppyFiles())
        form.Close()
    End Sub

    <Fact>
    Public Sub CancelEndsOnFinishCancelAndCloses()
        Dim form As frmMain = StartAt(States.Selection)
        form.btnCancel.PerformClick()
        EndsOnAndCloses(form, States.FinishCancel)
    End Sub

    ''
    ' An end step leaves one button, which closes the window
    Private Shared Sub EndsOnAndCloses(ByVal form As frmMain, ByVal state As States)
        Assert.Equal(state, form.StateInfo_.CurrentState)
        Assert.False(form.btnCancel.Visible)
        form.btnNext.PerformClick()
        Assert.True(form.IsDisposed)
    End Sub

    Private Function FloppyFiles() As String()
        ' Paths are made relative to Floppy_ and sorted, so nested files compare against
        ' Path.Combine results on any platform.
        Return Directory.GetFiles(Floppy_, "*", SearchOption.AllDirectories).Select(Function(f) f.Substring(Floppy_.Length + 1)).OrderBy(Function(f) f).ToArray()
    End Function
End Class
