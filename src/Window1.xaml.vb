' Lets the user pick JPEG files into a list, choose an output folder, and write a re-encoded copy
' of each image there. Every list entry carries its own path, and the purge click copies those
' paths into Images and the folder into SaveLocation. A BackgroundWorker then saves the images off
' the UI thread through SavePurgedImage and reports each success by index. The UI-thread handlers
' use that index to swap the entry's icon to a checkmark. When the run completes, the controls are
' re-enabled and DialogWindow is shown.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging

Public Class MainWindow
    ''' <summary>
    ''' Paths are copied from the list on the UI thread before processing, so the worker thread
    ''' reads this list rather than WPF controls it may not touch.
    ''' </summary>
    Private Images As New ArrayList
    Private SaveLocation As String

    Private Sub btnAddImages_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAddImages.Click
        Dim fileDialog As New Microsoft.Win32.OpenFileDialog
        fileDialog.Filter = "Jpg Images|*.jpg; *.jpeg"
        fileDialog.Multiselect = True

        If fileDialog.ShowDialog = True Then

            Dim filepath As String
            For Each filepath In fileDialog.FileNames
                AddImageToList(filepath)
            Next

            ' The first entry is selected only when nothing is selected yet, so an existing
            ' selection survives later additions.
            If lstImages.HasItems And lstImages.SelectedIndex = -1 Then lstImages.SelectedIndex = 0

            EnableDisableImageControls()
        End If
    End Sub

    ''' <summary>
    ''' Each entry is a ListBoxItem holding a horizontal StackPanel whose child 0 is the status icon
    ''' and child 1 is a Label with the full path. The duplicate check, the purge handler and
    ''' bw_ProgressChanged all read those child positions, so this layout must stay in step with
    ''' them.
    ''' </summary>
    Private Sub AddImageToList(ByVal ImgPath As String)
        Dim isAlreadyAdded = False

        If lstImages.Items.Count > 0 Then
            Dim i As Integer
            Dim tmp As String
            Dim p As StackPanel
            For i = 0 To lstImages.Items.Count - 1
                p = lstImages.Items(i).content
                tmp = CType(p.Children(1), Label).Content

                ' Duplicates are found by comparing the path text with =, so the same file picked
                ' again is skipped.
                If tmp = ImgPath Then
                    isAlreadyAdded = True
                    Exit For
                End If
            Next
        End If

        If Not isAlreadyAdded Then
            Dim p As New StackPanel
            Dim i As New Image
            Dim l As New Label
            Dim li As New ListBoxItem

            p.Orientation = Orientation.Horizontal
            Dim u As New Uri("/ExifPurge;component/Images/image.png", UriKind.Relative)

            l.Content = ImgPath

            i.Source = New BitmapImage(u)
            i.Stretch = Media.Stretch.None
            l.Padding = New Thickness(0)
            l.Margin = New Thickness(4, 0, 0, 0)


            p.Children.Add(i)
            p.Children.Add(l)

            li.Content = p
            lstImages.Items.Add(li)
        End If
    End Sub

    Private Sub btnSelectFolder_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSelectFolder.Click
        Dim oDialog As New Windows.Forms.FolderBrowserDialog

        If oDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtSaveLocation.Text = oDialog.SelectedPath
        End If
    End Sub

    Private Sub btnPurgeExifData_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnPurgeExifData.Click
        If lstImages.Items.Count <= 0 Then
            MsgBox("Please add Images to remove exif data")
            Return
        End If

        If String.IsNullOrEmpty(txtSaveLocation.Text.Trim) Then
            MsgBox("Please select the folder for the output")
            Return
        End If

        ' This is stored in a field because SavePurgedImage reads SaveLocation on the worker
        ' thread.
        SaveLocation = txtSaveLocation.Text.Trim
        Cursor = Input.Cursors.Wait
        DisableControls()

        'Create arraylist with all images to process
        Images.Clear()
        Dim i As Integer
        Dim tmp As String
        Dim p As StackPanel
        For i = 0 To lstImages.Items.Count - 1
            p = CType(lstImages.Items(i), ListBoxItem).Content
            tmp = CType(p.Children(1), Label).Content

            Images.Add(tmp)
        Next

        'Process images in background thread
        'So the UI does not freeze while processing
        Dim bw As New BackgroundWorker
        ' ReportProgress throws unless this flag is set.
        bw.WorkerReportsProgress = True
        AddHandler bw.DoWork, AddressOf bw_DoWork
        AddHandler bw.ProgressChanged, AddressOf bw_ProgressChanged
        AddHandler bw.RunWorkerCompleted, AddressOf bw_RunWorkerCompleted
        bw.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Runs on the worker thread and reports each saved image's list index as UserState; an image
    ''' that fails to save is not reported and keeps its icon.
    ''' </summary>
    Private Sub bw_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim worker = CType(sender, BackgroundWorker)

        Dim i As Integer
        For i = 0 To Images.Count - 1
            ' The handler ignores the fixed percentage and reads only the index i passed as
            ' UserState.
            If SavePurgedImage(Images(i)) Then worker.ReportProgress(10, i)
        Next
    End Sub

    Private Sub bw_ProgressChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        Dim u As New Uri("/ExifPurge;component/Images/checkmark.png", UriKind.Relative)
        Dim p As StackPanel
        ' UserState indexes both Images and the list, because Images was filled from the list in
        ' the same order.
        p = CType(lstImages.Items(e.UserState), ListBoxItem).Content
        CType(p.Children(0), Image).Source = New BitmapImage(u)

        lstImages.ScrollIntoView(lstImages.Items(e.UserState))

        ' The text shows the index plus one against the list count. For example, index 2 of seven
        ' items gives "3 of 7 saved", and an earlier failure does not lower the figure.
        btnAddImages.Content = String.Format("{0} of {1} saved", e.UserState + 1, lstImages.Items.Count)
    End Sub

    Private Sub bw_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        EnableControls()
        btnAddImages.Content = "Select Images"
        Cursor = Input.Cursors.Arrow

        ' The notice dialog opens after every run, whether or not any image was saved.
        Dim d As New DialogWindow
        d.ShowDialog()
        d = Nothing

    End Sub

    Private Function SavePurgedImage(ByVal ImgPath As String) As Boolean
        Dim SaveOk = True

        Try
            ' The file is decoded into a BitmapImage, and the frame passed to the encoder is built
            ' from that alone, with no metadata argument given to BitmapFrame.Create.
            Dim bi As New BitmapImage(New Uri("file://" & ImgPath))
            ' The output keeps the input file name inside SaveLocation, and FileMode.Create
            ' overwrites any existing file with that name.
            Dim diskfileName As String = SaveLocation & "\" & Path.GetFileName(ImgPath)
            Dim enc As BitmapEncoder = Nothing
            Dim diskfileExt = System.IO.Path.GetExtension(ImgPath)

            ' Only the listed extensions get an encoder. Any other extension leaves enc as
            ' Nothing, so the Frames call throws, the Catch returns False, and the entry keeps its
            ' original icon.
            Select Case diskfileExt.ToLower
                Case ".jpeg", ".jpg"
                    enc = New JpegBitmapEncoder
                Case ".png"
                    enc = New PngBitmapEncoder
                    enc.Palette = BitmapPalettes.WebPaletteTransparent
                Case ".gif"
                    enc = New GifBitmapEncoder
                    enc.Palette = BitmapPalettes.WebPaletteTransparent
                Case ".bmp"
                    enc = New BmpBitmapEncoder
                Case ".tif"
                    enc = New TiffBitmapEncoder
                Case ".tiff"
                    enc = New TiffBitmapEncoder
            End Select

            enc.Frames.Add(BitmapFrame.Create(bi))

            Using fs As New FileStream(diskfileName, FileMode.Create)
                enc.Save(fs)
            End Using
        Catch ex As Exception
            ' Any failure, such as an unreadable source or a write error, is reported only as
            ' False, with no message.
            SaveOk = False
        End Try

        Return SaveOk
    End Function

    Private Sub EnableControls()
        txtSaveLocation.IsEnabled = True
        btnAddImages.IsEnabled = True
        btnSelectFolder.IsEnabled = True
        btnPurgeExifData.IsEnabled = True
        lstImages.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Input is disabled while the worker runs, and EnableControls restores it in
    ''' bw_RunWorkerCompleted.
    ''' </summary>
    Private Sub DisableControls()
        txtSaveLocation.IsEnabled = False
        btnAddImages.IsEnabled = False
        btnSelectFolder.IsEnabled = False
        btnPurgeExifData.IsEnabled = False
        lstImages.IsEnabled = False
    End Sub

    Private Sub btnRemoveAll_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRemoveAll.Click
        lstImages.Items.Clear()
        EnableDisableImageControls()
    End Sub

    ''' <summary>
    ''' Purge, Remove All and the output group are usable only while the list holds at least one
    ''' item.
    ''' </summary>
    Private Sub EnableDisableImageControls()
        Dim bEnable As Boolean = False

        If lstImages.Items.Count > 0 Then bEnable = True

        btnRemoveAll.IsEnabled = bEnable
        gbOutputLocation.IsEnabled = bEnable
        btnPurgeExifData.IsEnabled = bEnable
    End Sub

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        EnableDisableImageControls()
    End Sub

    Private Sub lstImages_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles lstImages.KeyDown
        If e.Key = Key.Delete Then
            Dim i As Integer = lstImages.SelectedIndex

            If i <> -1 Then
                lstImages.Items.RemoveAt(i)

                ' When the removed item was the last one, the selection moves back by one. For
                ' example, deleting index 2 of three items leaves two and selects index 1.
                ' Deleting the only item selects -1, which clears the selection.
                If i = lstImages.Items.Count Then
                    lstImages.SelectedIndex = i - 1
                Else
                    lstImages.SelectedIndex = i
                End If
            End If

            EnableDisableImageControls()
        End If
    End Sub

    Private Sub Hyperlink1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Hyperlink1.Click
        System.Diagnostics.Process.Start("http://www.exifpurge.example")
    End Sub

    Private Sub Hyperlink2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Hyperlink2.Click
        System.Diagnostics.Process.Start("http://www.landaren.example/?o=exifpurge&utm_source=exifpurge&utm_medium=app&utm_campaign=exifpurge")
    End Sub
End Class
