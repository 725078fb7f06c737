Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Microsoft.Win32
Imports ESSTSNor.SSMS.Encryption
Imports Xunit

''' <summary>
''' xUnit builds a new instance for each test, so the constructor and Dispose run around every test.
''' Together they save the user's EZSSMS registry values and the .dat files in TempFolder, give the
''' test a clean state, and put everything back afterwards.
''' </summary>
Public Class ESSNorTests
    Implements IDisposable

    Private Class TappableItem
        Inherits ESSNor

        Public Sub Tap()
            ' Simulates a single left-button press at client point 150,20, which the tests treat
            ' as a tap on the Today item.
            OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, 150, 20, 0))
        End Sub
    End Class

    Private ReadOnly SettingNames() As String = {"AppPath", "Title", "Message", "Image", "TextColor"}
    ''' <summary>
    ''' Holds Nothing for each value that did not exist, so Dispose knows to delete that value
    ''' rather than restore it.
    ''' </summary>
    Private ReadOnly SavedSettings As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Keyed by full path, so Dispose can write each file back to where it was.
    ''' </summary>
    Private ReadOnly SavedFiles As New Dictionary(Of String, Byte())
    ''' <summary>
    ''' Must match the folder the item watches for notification files; the companion stub builds the
    ''' same path.
    ''' </summary>
    Private ReadOnly TempFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ESSTemp")
    ''' <summary>
    ''' Ends with a separator because file names are appended to it directly, as in Picture and the
    ''' profile path "…HContactv2.dat".
    ''' </summary>
    Private ReadOnly AppPath As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & Path.DirectorySeparatorChar
    Private ReadOnly Picture As String = AppPath & "alice.png"
    Private ReadOnly Host As New Form()
    Private ReadOnly Item As New TappableItem()

    Public Sub New()
        Dim rekey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\EZSSMS")
        For Each name As String In SettingNames
            SavedSettings(name) = rekey.GetValue(name)
        Next
        rekey.Close()
        Directory.CreateDirectory(TempFolder)
        For Each name As String In Directory.GetFiles(TempFolder, "*.dat")
            SavedFiles(name) = File.ReadAllBytes(name)
            ' Moves aside any existing notification or refresh files, so the item starts with no
            ' pending signals.
            File.Delete(name)
        Next
        Directory.CreateDirectory(AppPath)
        ' A blank 32×32 bitmap saved to disk, used wherever a test needs a picture that loads.
        Using bmp As New Bitmap(32, 32)
            bmp.Save(Picture)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Disposing the form also disposes Item, because Item is one of its child controls.
        Host.Dispose()
        ' The item's timers belong to no container, so they are stopped here lest they go on
        ' taking the next test's files.
        For Each name As String In {"Timer1", "Timer2"}
            ' The timers are read by name as non-public instance properties of ESSNor, so renaming
            ' them there breaks this line.
            CType(GetType(ESSNor).GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Item), System.Windows.Forms.Timer).Dispose()
        Next
        Dim rekey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\EZSSMS")
        For Each name As String In SettingNames
            ' DeleteValue is called with False, so a value that is already missing raises no
            ' error.
            If SavedSettings(name) Is Nothing Then rekey.DeleteValue(name, False) Else rekey.SetValue(name, SavedSettings(name))
        Next
        rekey.Close()
        ' The test's own signal files are deleted before the saved ones are written back. In the
        ' other order, a restored file with the same name, such as Refresh.dat, would be deleted.
        For Each name As String In Directory.GetFiles(TempFolder, "*.dat")
            File.Delete(name)
        Next
        For Each saved As KeyValuePair(Of String, Byte()) In SavedFiles
            File.WriteAllBytes(saved.Key, saved.Value)
        Next
        Directory.Delete(AppPath, True)
    End Sub

    ' The companion SMS app's writes: settings, one encoded contact record, a notification.
    Private Sub Settings(ByVal title As String, ByVal image As String, ByVal textColor As String)
        Dim rekey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\EZSSMS")
        rekey.SetValue("AppPath", AppPath)
        rekey.SetValue("Title", title)
        rekey.SetValue("Message", "No new messages")
        rekey.SetValue("Image", image)
        rekey.SetValue("TextColor", textColor)
        rekey.Close()
        ' Creates RefreshDfault.dat. SignalFilesReloadProfileAndSettings expects the item to
        ' reread the settings when it sees this file and then remove it.
        Notify("RefreshDfault")
    End Sub

    Private Sub Contact(ByVal key As String, ByVal title As String, ByVal picture As String)
        ' Indexes 0 to 11 make twelve fields, and the unset ones join as empty text. For key
        ' "alice", title "Alice" and picture P, the line is "!@#alice!@#!@#!@#!@#P!@#Message from
        ' Alice!@#!@#!@#!@#!@#Alice" before it is encoded.
        Dim fields(11) As String
        fields(1) = key : fields(5) = picture : fields(6) = "Message from " & title : fields(11) = title
        File.AppendAllText(AppPath & "HContactv2.dat", EncryptorDecryptor.EncryptDecrypt(String.Join("!@#", fields)) & vbCrLf)
        Notify("Refresh")
    End Sub

    ' A profile line that decodes to too few fields.
    Private Sub MalformedRecord()
        ' Written without encoding and with no "!@#", so it splits into a single field.
        File.AppendAllText(AppPath & "HContactv2.dat", "x" & vbCrLf)
    End Sub

    Private Sub Notify(ByVal key As String)
        ' The file is empty because only its name, the key plus ".dat", carries the signal.
        File.WriteAllText(Path.Combine(TempFolder, key & ".dat"), "")
    End Sub

    Private Function Queued(ByVal key As String) As Boolean
        Return File.Exists(Path.Combine(TempFolder, key & ".dat"))
    End Function

    Private Sub Start()
        Host.ClientSize = Item.Size
        Host.Controls.Add(Item)
        Host.Show()
        ' The item counts as started once its private CTitle field is set.
        Assert.True(WaitFor(Function() Shown("CTitle") IsNot Nothing, 8))
    End Sub

    ' Runs the message loop until the condition holds or the time is up.
    Private Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Double = 8) As Boolean
        Dim limit As DateTime = DateTime.Now.AddSeconds(seconds)
        Do Until condition() OrElse DateTime.Now > limit
            ' The tests run no Application.Run, so pumping messages here is what lets the item's
            ' Windows Forms timers tick.
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
        ' The condition is checked once more, so a timeout returns False unless the last state
        ' happens to satisfy it.
        Return condition()
    End Function

    Private Function Shown(ByVal field As String) As Object
        ' Reads a private field by name, so every field named in these tests must keep its name in
        ' ESSNor.
        Return GetType(ESSNor).GetField(field, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Item)
    End Function

    Private ReadOnly Property PictureBox() As PictureBox
        Get
            ' Assumes the picture box is the item's first child control.
            Return Item.Controls(0)
        End Get
    End Property

    <Fact>
    Public Sub DefaultItemShowsSettings()
        ' The tests expect text colour "0" to give White here and "1" to give Black in
        ' SignalFilesReloadProfileAndSettings.
        Settings("Ess SMS", Picture, "0")
        Start()
        Assert.Equal("Ess SMS", Shown("CTitle"))
        Assert.Equal("No new messages", Shown("CMessage"))
        Assert.Equal(Color.White, Shown("fontColor"))
        Assert.True(PictureBox.Visible)
        Assert.NotNull(PictureBox.Image)
    End Sub

    <Fact>
    Public Sub NotificationsTakeTurnsThenDefaultReturns()
        Settings("Ess SMS", "", "0")
        Contact("alice", "Alice", Picture)
        Contact("carol", "Carol", "")
        ' Placed after the valid records, so the test expects one bad line not to stop the records
        ' before it from loading.
        MalformedRecord()
        Start()
        Notify("alice")
        Notify("carol")
        Assert.True(WaitFor(Function() Shown("CTitle") = "Alice"))
        Assert.Equal("Message from Alice", Shown("CMessage"))
        Assert.True(PictureBox.Visible)
        Assert.True(WaitFor(Function() Shown("CTitle") = "Carol"))
        ' Carol's record has an empty picture, so the picture box is expected to hide.
        Assert.False(PictureBox.Visible)
        File.Delete(Path.Combine(TempFolder, "alice.dat"))
        File.Delete(Path.Combine(TempFolder, "carol.dat"))
        ' The default settings are expected to return only once both notification files are gone.
        Assert.True(WaitFor(Function() Shown("CTitle") = "Ess SMS"))
    End Sub

    <Fact>
    Public Sub UnreadablePictureInTurnKeepsCycling()
        Settings("Ess SMS", "", "0")
        For Each key As String In {"ann", "ben"}
            File.Copy(Picture, AppPath & key & ".png")
            Contact(key, key, AppPath & key & ".png")
        Next
        Start()
        Notify("ann")
        Notify("ben")
        ' Waits until Refresh.dat has been consumed, meaning the profile with both records has
        ' been reread.
        Assert.True(WaitFor(Function() Not Queued("Refresh")))
        ' The rescan shows the folder's first file; the second is shown in turn by Timer2.
        Dim keys() As String = Array.ConvertAll(Directory.GetFiles(TempFolder, "*.dat"), AddressOf Path.GetFileNameWithoutExtension)
        ' Replaces the second picture with text, so loading it fails when its turn comes.
        File.WriteAllText(AppPath & keys(1) & ".png", "not a picture")
        ' With a condition that is never true, this just pumps messages for 3 seconds.
        WaitFor(Function() False, 3)
        Assert.Equal(keys(0), Shown("CTitle"))
        File.Delete(Path.Combine(TempFolder, keys(1) & ".dat"))
        ' keys(1).dat is already deleted, so the tap dismisses keys(0), and nothing is left to
        ' show but the default.
        Item.Tap()
        Assert.True(WaitFor(Function() Shown("CTitle") = "Ess SMS"))
    End Sub

    <Fact>
    Public Sub TapOnControlOrPictureDismissesNotification()
        Settings("Ess SMS", "", "0")
        Contact("alice", "Alice", Picture)
        Start()
        Notify("alice")
        Assert.True(WaitFor(Function() Shown("CTitle") = "Alice"))
        Item.Tap()
        Assert.False(Queued("alice"))
        Assert.True(WaitFor(Function() Shown("CTitle") = "Ess SMS"))
        Notify("alice")
        Assert.True(WaitFor(Function() Shown("CTitle") = "Alice"))
        ' OnClick is protected, so it is called through reflection to simulate a click on the
        ' picture box.
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(PictureBox, {EventArgs.Empty})
        Assert.False(Queued("alice"))
    End Sub

    <Fact>
    Public Sub SignalFilesReloadProfileAndSettings()
        Settings("Ess SMS", "", "0")
        Start()
        Contact("dave", "Dave", "")
        MalformedRecord()
        Settings("Ess SMS 2", "", "1")
        Assert.True(WaitFor(Function() Shown("CTitle") = "Ess SMS 2"))
        Assert.Equal(Color.Black, Shown("fontColor"))
        ' Both refresh files are expected to be deleted once they have been handled.
        Assert.False(Queued("Refresh") Or Queued("RefreshDfault"))
        Notify("dave")
        Assert.True(WaitFor(Function() Shown("CTitle") = "Dave"))
    End Sub

    <Fact>
    Public Sub TapOnNotificationWithMissingPictureDeletesItsOwnFile()
        Settings("Ess SMS", "", "0")
        Contact("alice", "Alice", Picture)
        ' The picture path points to a file that does not exist.
        Contact("bob", "Bob", AppPath & "missing.png")
        Start()
        Notify("alice")
        Notify("bob")
        Assert.True(WaitFor(Function() Shown("CTitle") = "Bob"))
        Assert.False(PictureBox.Visible)
        Item.Tap()
        ' The tap must delete only the notification on screen, Bob's, and leave Alice's queued.
        Assert.False(Queued("bob"))
        Assert.True(Queued("alice"))
    End Sub

    <Fact>
    Public Sub KeyWithoutRecordKeepsDefaultAndTapDeletesNothing()
        Settings("Ess SMS", "", "0")
        Start()
        ' No record has the key "zoe".
        Notify("zoe")
        WaitFor(Function() False, 3)
        Assert.Equal("Ess SMS", Shown("CTitle"))
        Item.Tap()
        WaitFor(Function() False, 1.5)
        ' A key with no record is never shown, so a tap must not delete its file.
        Assert.True(Queued("zoe"))
        Assert.Equal("Ess SMS", Shown("CTitle"))
    End Sub
End Class
