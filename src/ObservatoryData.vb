''' <summary>
''' A Windows Forms window that edits an observer's name, observatory, location, latitude, longitude
''' and time zone, and keeps typed copies of them in data for other code to read. Settings move
''' between the text boxes and .obs files through loadconfig and saveconfig, which wrap each box in
''' a named tag. updatedata copies the boxes into data after every load, on Exit and whenever the
''' window is hidden. Construction loads ObservatoryLast.obs from path, and closing saves there and
''' hides the window instead of disposing it, so one instance lasts the whole session.
''' </summary>
Public Class ObservatoryData
    ''' <summary>
    ''' Last file loaded or saved; the load and save methods return it when nothing is chosen, so
    ''' the menu handlers keep the old value.
    ''' </summary>
    Private filelast As String
    Public data As observatory
    ''' <summary>
    ''' Folder for ObservatoryLast.obs and starting folder of both dialogs; when empty, the bare
    ''' file name is used.
    ''' </summary>
    Public path As String

    Public Structure observatory
        Dim observer As String
        Dim observatory As String
        Dim location As String
        Dim latitude As Double
        Dim longitude As Double
        Dim timezone As Integer
    End Structure

    Public Sub New(p As String)
        MyBase.New()

        'This is required by the designer.
        InitializeComponent()

        'add any initialization after the InitializeComponent() call.
        path = p
        Dim lastpath = "ObservatoryLast.obs"
        If Not String.IsNullOrEmpty(path) Then
          lastpath = My.Computer.FileSystem.CombinePath(path,lastpath)
        End If
        ' data starts as the designer defaults, such as a time zone of -4, and keeps them when the
        ' last file is missing or unreadable, as any failure is swallowed.
        updatedata()
        Try
            filelast = loadconfig(lastpath)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Without a file name, an open dialog asks for one, and a cancelled dialog leaves FileName
    ''' empty so filelast comes back unchanged.
    ''' </summary>
    Public Function loadconfig(Optional filename As String = Nothing) As String
        If String.IsNullOrEmpty(filename) Then
            Dim loadDialog As New OpenFileDialog()
            loadDialog.CheckFileExists = True
            loadDialog.Filter = "Config files|*.obs"
            loadDialog.Title = "Load configuration"
            loadDialog.InitialDirectory = path
            loadDialog.ShowDialog()
            filename = loadDialog.FileName
        End If
        ' A missing file changes nothing and also returns filelast.
        If Not String.IsNullOrEmpty(filename) AndAlso My.Computer.FileSystem.FileExists(filename) Then
            Dim fr As String = My.Computer.FileSystem.ReadAllText(filename, System.Text.Encoding.UTF8)

            ' Each tag is read in its own Try, so a tag that is absent or fails leaves only that
            ' box as it was.
            Try
                ObserverBox.Text = XMLTag(fr, "observer", False)
            Catch
            End Try
            Try
                ObservatoryBox.Text = XMLTag(fr, "observatory", False)
            Catch
            End Try
            Try
                LocationBox.Text = XMLTag(fr, "location", False)
            Catch
            End Try
            Try
                LatitudeBox.Text = XMLTag(fr, "latitude", False)
            Catch
            End Try
            Try
                LongitudeBox.Text = XMLTag(fr, "longitude", False)
            Catch
            End Try
            Try
                TimeZoneBox.Text = XMLTag(fr, "timezone", False)
            Catch
            End Try
            ' Refreshes data so it matches the newly loaded boxes.
            updatedata()
            Me.Text = sprintf("%s - %s", Me.Name, My.Computer.FileSystem.GetName(filename))
            Return filename
        End If
        Return filelast
    End Function

    ''' <summary>
    ''' Writes the raw box text, not data, so a value that does not parse is still saved exactly as
    ''' typed.
    ''' </summary>
    Public Function saveconfig(Optional filename As String = Nothing) As String
        If String.IsNullOrEmpty(filename) Then
            Dim saveDialog As New SaveFileDialog()
            saveDialog.CheckFileExists = True
            saveDialog.Filter = "config files|*.obs"
            saveDialog.Title = "Save observatory"
            ' This later setting replaces the True above, so the dialog accepts a new file name.
            saveDialog.CheckFileExists = False
            saveDialog.AddExtension = True
            saveDialog.InitialDirectory = path
            saveDialog.ShowDialog()
            filename = saveDialog.FileName
        End If
        If Not String.IsNullOrEmpty(filename) Then
            Dim fr As String = ""
            fr = fr & XMLEnclose(ObserverBox.Text, "observer") & vbCrLf
            fr = fr & XMLEnclose(ObservatoryBox.Text, "observatory") & vbCrLf
            fr = fr & XMLEnclose(LocationBox.Text, "location") & vbCrLf
            fr = fr & XMLEnclose(LatitudeBox.Text, "latitude") & vbCrLf
            fr = fr & XMLEnclose(LongitudeBox.Text, "longitude") & vbCrLf
            fr = fr & XMLEnclose(TimeZoneBox.Text, "timezone") & vbCrLf
            ' Overwrites the whole file, six tag lines in fixed order.
            My.Computer.FileSystem.WriteAllText(filename, fr, False, System.Text.Encoding.UTF8)
            Me.Text = sprintf("%s - %s", Me.Name, My.Computer.FileSystem.GetName(filename))
            Return filename
        End If
        Return filelast
    End Function

    Private Sub LoadToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LoadToolStripMenuItem.Click
        filelast = loadconfig()
    End Sub

    Private Sub SaveToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveToolStripMenuItem.Click
        ' Before any load or save filelast is empty, so saveconfig shows its dialog and this acts
        ' as Save As.
        filelast = saveconfig(filelast)
    End Sub

    Private Sub SaveAsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveAsToolStripMenuItem.Click
        filelast = saveconfig()
    End Sub

    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ObservatoryData_FormClosing(Nothing, Nothing)
    End Sub


    ''' <summary>
    ''' Hides the window but keeps it alive, so data and the box contents stay available.
    ''' </summary>
    Private Sub ExitToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem1.Click
        updatedata()
        Me.Visible = False
    End Sub

    ''' <summary>
    ''' Each conversion is in its own Try, so for example a latitude of "abc" keeps the previous
    ''' latitude while the other fields still update.
    ''' </summary>
    Sub updatedata()
        Try
            data.latitude = CDbl(LatitudeBox.Text)
        Catch
        End Try
        Try
            data.longitude = CDbl(LongitudeBox.Text)
        Catch
        End Try
        Try
            data.timezone = CInt(TimeZoneBox.Text)
        Catch
        End Try
        Try
            data.observer = ObserverBox.Text
        Catch
        End Try
        Try
            data.observatory = ObservatoryBox.Text
        Catch
        End Try
        Try
            data.location = LocationBox.Text
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Every close writes the current boxes to ObservatoryLast.obs, which the constructor reads
    ''' back next time; filelast is left unchanged.
    ''' </summary>
    Private Sub ObservatoryData_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        updatedata()
        Dim lastpath = "ObservatoryLast.obs"
        If Not String.IsNullOrEmpty(path) Then
          lastpath = My.Computer.FileSystem.CombinePath(path,lastpath)
        End If
        saveconfig(lastpath)
        ' e is Nothing when this handler is called directly, and then there is no close to cancel.
        If e IsNot Nothing Then
          e.Cancel = True
        End If
        Me.Visible = False
    End Sub

    Private Sub ObservatoryData_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        ' Hiding by any route refreshes data.
        If (Not Visible) Then
          updatedata()
        End If
    End Sub
End Class
