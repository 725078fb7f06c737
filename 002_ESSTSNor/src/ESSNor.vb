' A Today screen user control shows a default title, message and picture, and cycles through
' per-contact entries while marker .dat files sit in a temp folder under the user's application
' data. On its first tick, Timer1 loads settings from the registry and the decoded hide-contact
' file, then polls that folder every second. ChkFolder collects the marker names and shows the
' first one. Timer2 steps through the rest and hands control back to ChkFolder at the end. Tapping
' the control or its picture deletes the marker for the contact on show and rescans at once.
Imports System.IO
Imports Microsoft.Win32
Imports ESSWTS

<TodayScreenItemAttribute("My First Today Screen Item")> Public Class ESSNor
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Each .dat file in this folder is a marker, and its name without the extension is matched
    ''' against a record's ContactPhone.
    ''' </summary>
    Dim tempfolder As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\ESSTemp\"
    Dim HideContactFile As String
    Dim AppPath As String
    Dim DTitle As String
    Dim Dmessage As String
    Dim DPicPath As String
    Dim CTitle As String
    Dim CMessage As String
    Dim CPicPath As String
    Dim BMP As Drawing.Bitmap
    Dim nfont As Font
    Dim fontColor As Color
    ''' <summary>
    ''' DisplayItem holds the marker names from the latest scan, and SofarDisplay is the index of
    ''' the one on show.
    ''' </summary>
    Dim DisplayItem As List(Of String) = New List(Of String)
    Dim Displayingdefault As Boolean
    Dim Loaded As Boolean
    Dim displayitemcount As Short
    Dim SofarDisplay As Short
    Dim HiderecordList As ArrayList = New ArrayList


    ''' <summary>
    ''' One decoded record from the hide-contact file, keeping only the fields that drive the
    ''' display.
    ''' </summary>
    Structure NamePhone
        Dim ContactPhone As String
        Dim Title As String
        Dim Message As String
        Dim ImagePath As String
    End Structure


    Private Sub ReadDefault()
        ' The key is opened read-only. The defaults and the application path come from here, and
        ' the hide-contact file path is built from that application path.
        Dim rekey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\EZSSMS\", False)
        AppPath = rekey.GetValue("AppPath")
        HideContactFile = AppPath + "HContactv2.dat"
        DTitle = rekey.GetValue("Title")
        Dmessage = rekey.GetValue("Message")
        DPicPath = rekey.GetValue("Image")
        ' A TextColor of "0" gives white text; any other value, including a missing one, gives
        ' black.
        If rekey.GetValue("TextColor") = "0" Then
            fontColor = Color.White
        Else
            fontColor = Color.Black
        End If
        nfont = New Font(Me.Font.Name, 8, FontStyle.Regular)
        rekey.Close()
        rekey = Nothing
    End Sub
    ''' <summary>
    ''' Rebuilds HiderecordList from scratch, so records dropped from the file disappear from memory
    ''' too.
    ''' </summary>
    Private Sub ReadProfile()
        If File.Exists(HideContactFile) Then
            Dim buffer As String
            Dim encrypted As String
            Dim profileReader As System.IO.StreamReader = New System.IO.StreamReader(HideContactFile)
            HiderecordList.Clear()
            Do
                encrypted = profileReader.ReadLine
                If encrypted <> "" Then
                    buffer = SSMS.Encryption.EncryptorDecryptor.EncryptDecrypt(encrypted)
                    Dim retrievevar As NamePhone
                    ' Fields are split on the delimiter. A line needs at least twelve fields,
                    ' because index 11 is read as the title.
                    Dim str() As String = Split(buffer, "!@#")
                    retrievevar.ContactPhone = str(1)
                    retrievevar.ImagePath = str(5) 'picture path field
                    retrievevar.Message = str(6)
                    retrievevar.Title = str(11)
                    HiderecordList.Add(retrievevar)
                End If
            Loop Until encrypted Is Nothing
            profileReader.Close()
            profileReader = Nothing
        End If
    End Sub
    ''' <summary>
    ''' The picture is shown only when a path is set and the file exists. Otherwise the box is
    ''' hidden and Paint omits its border.
    ''' </summary>
    Private Sub DisplayDefault()

        Displayingdefault = True
        If DPicPath <> "" Then
            If File.Exists(DPicPath) Then
                If BMP IsNot Nothing Then BMP.Dispose()
                BMP = New Drawing.Bitmap(DPicPath)
                PictureBox1.Image = BMP
                PictureBox1.Visible = True
            Else
                PictureBox1.Visible = False
            End If
        Else
            PictureBox1.Visible = False
        End If
        CTitle = DTitle : CMessage = Dmessage
        Me.Refresh()
    End Sub


    Private Sub ESSNor_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        PressToday()
    End Sub

    Private Sub PressToday()
        ' An empty Tag means no contact entry is on show, so a tap only repaints.
        If PictureBox1.Tag = "" Then
            Me.Refresh()
        Else
            ' Both timers stop first, so no tick can change the Tag or the file list while the
            ' marker is deleted and the rescan runs.
            Timer2.Enabled = False
            Timer1.Enabled = False
            If File.Exists(tempfolder & PictureBox1.Tag & ".dat") Then
                File.Delete(tempfolder & PictureBox1.Tag & ".dat")
                PictureBox1.Tag = ""
            End If

            Displayingdefault = False

            ChkFolder()
        End If
    End Sub

    Private Sub ESSNor_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        If nfont Is Nothing Then Exit Sub
        Dim gphic As System.Drawing.Graphics = e.Graphics
        Using blackpen As New Pen(Color.Black), textbrush As New SolidBrush(fontColor)
            If PictureBox1.Visible = True Then e.Graphics.DrawRectangle(blackpen, PictureBox1.Left - 1, PictureBox1.Top - 1, PictureBox1.Width + 1, PictureBox1.Height + 1)
            ' Text starts a quarter picture-width past the picture. With a 40-pixel picture and a
            ' 76-pixel control, x is 50 and the lines sit at y 8 and y 38.
            gphic.DrawString(CTitle, nfont, textbrush, PictureBox1.Width + (PictureBox1.Width / 4), Me.Height / 9.5)
            gphic.DrawString(CMessage, nfont, textbrush, PictureBox1.Width + (PictureBox1.Width / 4), Me.Height / 2)
        End Using
        gphic.Dispose()
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' The first tick loads settings and then drops the interval to 1000 ms for polling.
        ' ReadDefault must run first because it sets HideContactFile and the default values used by
        ' the next two calls.
        If Not Loaded Then
            Timer1.Enabled = False
            Loaded = True
            Try
                ReadDefault()
                DisplayDefault()
                ReadProfile()
            Catch ex As Exception
            End Try
            Timer1.Interval = 1000
            Timer1.Enabled = True
        Else
            ChkFolder()
        End If
    End Sub

    Private Sub ChkFolder()
        Try
            ' Timer1 stays off while the folder is scanned and restarts only on the branches with
            ' nothing to rotate, or on an error.
            Timer1.Enabled = False
            If Directory.Exists(tempfolder) Then

                ' These control markers are deleted before the listing below, so they never appear
                ' as contact names.
                If File.Exists(tempfolder & "Refresh.dat") Then
                    File.Delete(tempfolder & "Refresh.dat")
                    ReadProfile()
                End If
                If File.Exists(tempfolder & "RefreshDfault.dat") Then
                    File.Delete(tempfolder & "RefreshDfault.dat")
                    ReadDefault()
                    If Displayingdefault = True Then DisplayDefault()
                End If

                DisplayItem.Clear()

                Dim dfolder As DirectoryInfo = New DirectoryInfo(tempfolder)
                Dim files() As FileInfo = dfolder.GetFiles("*.dat")
                Dim fil As FileInfo
                For Each fil In files
                    DisplayItem.Add(Path.GetFileNameWithoutExtension(fil.Name))
                Next
                ' With items to show, Timer2 takes over and Timer1 stays off until Timer2 reaches
                ' the end of the list.
                If DisplayItem.Count > 0 Then
                    SofarDisplay = 0
                    displayitemcount = DisplayItem.Count
                    DisplayItemLoop(SofarDisplay)
                    Timer2.Enabled = True
                Else
                    ' The default is redrawn only when leaving contact display, which avoids
                    ' reloading the bitmap each second.
                    If Not Displayingdefault Then DisplayDefault()
                    Timer1.Enabled = True
                End If
            Else
                Directory.CreateDirectory(tempfolder)
                Timer1.Enabled = True
            End If

        Catch ex As Exception
            Timer1.Enabled = True
        End Try
 
    End Sub
    ''' <summary>
    ''' The first record whose phone matches the marker name wins. If nothing matches, the previous
    ''' title, message and picture stay on screen for that tick.
    ''' </summary>
    Private Sub DisplayItemLoop(ByVal index As Integer)
        Displayingdefault = False
        Dim i As Integer
        Dim retrievevar As NamePhone
        For i = 0 To HiderecordList.Count - 1
            retrievevar = HiderecordList.Item(i)
            If retrievevar.ContactPhone = DisplayItem(index) Then
                If retrievevar.ImagePath <> "" Then
                    If File.Exists(retrievevar.ImagePath) Then
                        If BMP IsNot Nothing Then BMP.Dispose()
                        BMP = New Drawing.Bitmap(retrievevar.ImagePath)
                        PictureBox1.Image = BMP
                        PictureBox1.Tag = DisplayItem(index)
                        PictureBox1.Visible = True
                    Else
                        PictureBox1.Tag = DisplayItem(index)
                        PictureBox1.Visible = False
                    End If
                Else
                    PictureBox1.Tag = DisplayItem(index)
                    PictureBox1.Image = Nothing
                    PictureBox1.Visible = False
                End If
                CTitle = retrievevar.Title
                CMessage = retrievevar.Message
                Me.Refresh()
                Exit For
            End If
        Next
    End Sub

    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        SofarDisplay = SofarDisplay + 1
        ' With three markers, ChkFolder shows index 0, the next two ticks show 1 and 2, and the
        ' third tick reaches 3, so the folder is rescanned.
        If SofarDisplay = DisplayItem.Count Then
            Timer2.Enabled = False
            ChkFolder()
        Else
            Try
                DisplayItemLoop(SofarDisplay)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Tapping the picture acts like tapping the control itself.
    ''' </summary>
    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox1.Click
        PressToday()
    End Sub
End Class
