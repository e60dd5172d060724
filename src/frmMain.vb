''
' The wizard that writes the driver disks: one window, one page per step of States
Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Has the same signature as GetUserString, which Load hands to Disks_.LoadData as AddressOf
    ''' GetUserString.
    ''' </summary>
    Public Delegate Function GetUserStringDelegate(ByVal id As String) As String

    ''' <summary>
    ''' Passed to LoadData as the most disks the list may hold; a list with more is refused, as the
    ''' tests show when a limit of 1 meets the two-disk list.
    ''' </summary>
    Private Const MAX_SUPPORTED_DISKS As Byte = 10

    ''' <summary>
    ''' Shared, so the tests and LoadData can look up texts without a form; each page's text is
    ''' fetched by the name of its state.
    ''' </summary>
    Private Shared ReadOnly UserStrings_ As New Resources.ResourceManager("mkfloppy.UserStrings", GetType(frmMain).Assembly)
    ''' <summary>
    ''' Folder of the program: disks.xml is loaded from here, and each disk's folders are combined
    ''' with it before copying.
    ''' </summary>
    Private ReadOnly AppPath_ As String = AppDomain.CurrentDomain.BaseDirectory
    Friend ReadOnly Disks_ As New DriverDisks
    Friend ReadOnly StateInfo_ As New StateInfo
    ''' <summary>
    ''' Filled by LoadData and shown on pages as placeholder {4}.
    ''' </summary>
    Private Model_ As String
    ''' <summary>
    ''' Nothing in this class assigns it directly; it is handed to IsFloppyDrivePresent before any
    ''' step that formats or copies, and it is the target of both.
    ''' </summary>
    Private DriveLetter_ As String

    ''' <summary>
    ''' Friend, so the tests can click the buttons and read the texts and the list.
    ''' </summary>
    Friend lblText As New Label
    Friend WithEvents lstDisks As New CheckedListBox
    Friend lblDescription As New Label
    Friend WithEvents btnNext As New Button
    Friend WithEvents btnCancel As New Button

    ''
    ' Returns the user string with the given id
    Public Shared Function GetUserString(ByVal id As String) As String
        Return UserStrings_.GetString(id)
    End Function

    ''' <summary>
    ''' Lays out the form as a fixed-size dialog: page text on top, disk list on the left with its
    ''' description to the right, buttons at the bottom right. ShowState sets btnNext's text for
    ''' each step.
    ''' </summary>
    Public Sub New()
        Text = GetUserString("Title")
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        ClientSize = New Size(480, 300)
        lblText.SetBounds(12, 12, 456, 90)
        lstDisks.SetBounds(12, 110, 220, 140)
        lstDisks.CheckOnClick = True
        lblDescription.SetBounds(244, 110, 224, 140)
        btnNext.SetBounds(300, 262, 80, 26)
        btnCancel.SetBounds(388, 262, 80, 26)
        btnCancel.Text = GetUserString("Cancel")
        Controls.AddRange(New Control() {lblText, lstDisks, lblDescription, btnNext, btnCancel})
    End Sub

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim strErr As String = Disks_.LoadData(MAX_SUPPORTED_DISKS, AppPath_, Model_, AddressOf GetUserString)
        ' In Visual Basic, Nothing compares equal to "", so a Nothing result, which the tests get
        ' on success, also counts as success.
        If strErr <> "" Then
            ' A list that fails to load skips straight to FinishCancel, with the error as the
            ' reason {5}.
            ShowState(States.FinishCancel, strErr)
            Return
        End If
        ' Disks_ is indexed from 1, so list item i-1 is Disks_(i); both list handlers below rely
        ' on this offset.
        For i As Byte = 1 To Disks_.Count
            lstDisks.Items.Add(Disks_(i).Label)
        Next
        ShowState(States.Welcome)
    End Sub

    ''
    ' Shows the page of a step. Its text may name the disk in hand ({0} label, {1} number in the set,
    ' {3} volume label), the drive ({2}), the model ({4}) and a reason ({5}).
    ' The steps that only do work move on by themselves.
    Private Sub ShowState(ByVal state As States, Optional ByVal reason As String = Nothing)
        ' SelectedDisk is Nothing until Selection is left, so an empty Disk supplies the
        ' placeholders on the earlier pages.
        Dim d As Disk = If(StateInfo_.SelectedDisk, New Disk)

        ' The nested calls below each record their caller's state. If the copy throws,
        ' PreviousState is the copy state, so Next copies again without formatting again. If the
        ' format fails, PreviousState is FormatFloppy, so Next formats again.
        StateInfo_.PreviousState = StateInfo_.CurrentState
        StateInfo_.CurrentState = state
        ' The resource text for each state chooses which of the six arguments it shows; a Nothing
        ' reason is formatted as empty.
        lblText.Text = String.Format(GetUserString(state.ToString()), d.Label, d.DiskNumber, DriveLetter_, d.VolumeLabel, Model_, reason)
        lstDisks.Visible = (state = States.Selection)
        lblDescription.Visible = lstDisks.Visible
        ' The two end steps hide Cancel, and Next then reads "Close" and closes the window.
        btnCancel.Visible = (state <> States.Finish And state <> States.FinishCancel)
        btnNext.Text = GetUserString(If(btnCancel.Visible, "Next", "Close"))
        ' Paints the page before the format or copy below blocks the UI thread.
        Refresh()

        ' Only the format and copy steps do work here. They always pass on to another state, so a
        ' click never finds them current.
        Try
            Select Case state
                Case States.FormatFloppy
                    If FormatFloppy(DriveLetter_, d.VolumeLabel) Then
                        ' Both copy states do the same work and differ only in their page text;
                        ' the disk number picks between them.
                        ShowState(If(d.DiskNumber = 1, States.CopyDataToFloppy_InsertFirstFloppy, States.CopyDataToFloppy_InsertNextFloppy))
                    Else
                        ShowState(States.CopyDataToFloppyFailed, GetUserString("Err_FormatFailed"))
                    End If
                Case States.CopyDataToFloppy_InsertFirstFloppy, States.CopyDataToFloppy_InsertNextFloppy
                    ' Each folder's contents land in the drive's root. For example, disk 2's
                    ' "drivers/net" and "drivers/common" leave net.inf and readme.txt at the top
                    ' of the floppy.
                    For Each folder As String In d.GetFolders
                        DirectoryCopy(Path.Combine(AppPath_, folder), DriveLetter_ & Path.DirectorySeparatorChar, True, True)
                    Next
                    ShowState(States.LabelFloppy)
            End Select
        Catch ex As Exception
            ' Any exception from formatting or copying becomes the reason shown on the failure
            ' page.
            ShowState(States.CopyDataToFloppyFailed, ex.Message)
        End Try
    End Sub

    ''
    ' Asks for the first floppy when the drive is there
    Private Sub FindFloppyDrive()
        ' RetryFloppy leads back here on Next, so the user is asked again until the drive is
        ' found.
        If IsFloppyDrivePresent(DriveLetter_) Then
            ShowState(States.InsertFirstFloppy)
        Else
            ShowState(States.RetryFloppy)
        End If
    End Sub

    Private Sub btnNext_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnNext.Click
        Dim d As Disk

        Select Case StateInfo_.CurrentState
            Case States.Welcome
                ShowState(States.Selection)
            Case States.Selection
                d = Disks_.GetFirstSelected
                If d Is Nothing Then
                    ' Stays on Selection; only the text changes.
                    lblText.Text = GetUserString("Err_NothingSelected")
                Else
                    ' DiskNumber counts the disks made in this run, not the disk's place in the
                    ' list. It fills {1} and picks the first-floppy or next-floppy text after
                    ' formatting.
                    d.DiskNumber = 1
                    StateInfo_.SelectedDisk = d
                    FindFloppyDrive()
                End If
            Case States.RetryFloppy
                FindFloppyDrive()
            Case States.InsertFirstFloppy, States.InsertNextFloppy
                ShowState(States.FormatFloppy)
            Case States.CopyDataToFloppyFailed
                ' Goes back to the step recorded by ShowState, so Next retries whatever failed.
                ShowState(StateInfo_.PreviousState)
            Case States.LabelFloppy
                d = Disks_.GetNextSelected
                If d Is Nothing Then
                    ShowState(States.Finish)
                Else
                    ' For example, the second ticked disk gets 2, whatever its position in the
                    ' list.
                    d.DiskNumber = StateInfo_.SelectedDisk.DiskNumber + 1
                    StateInfo_.SelectedDisk = d
                    ShowState(States.InsertNextFloppy)
                End If
            ' Any state without its own case also closes.
            Case Else                                   ' Finish, FinishCancel
                Close()
        End Select
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        ShowState(States.FinishCancel)
    End Sub

    Private Sub lstDisks_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lstDisks.SelectedIndexChanged
        lblDescription.Text = Disks_(lstDisks.SelectedIndex + 1).Description
    End Sub

    Private Sub lstDisks_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs) Handles lstDisks.ItemCheck
        ' ItemCheck fires before the check changes, so the new value comes from e.NewValue rather
        ' than from the item.
        Disks_(e.Index + 1).Selected = (e.NewValue = CheckState.Checked)
    End Sub
End Class
