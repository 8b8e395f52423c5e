' Shows a modal notice with one banner picked at random from five bundled images, opens a web page
' that matches the banner when it is clicked, and keeps the OK button disabled during a countdown.
' Window_Loaded picks the banner, builds Link from its name and starts the one-second timer.
' timer_Tick then counts SecLeft down, finally enabling OK and stopping the timer.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Public Class DialogWindow
    Private Banners As New ArrayList
    Private Link As String
    Private timer As New DispatcherTimer
    Private SecLeft As Integer


    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Banners.Add("PhotoJoiner1.png")
        ' Four numbered banners follow the first one, so Banners holds five names with indexes 0
        ' to 4.
        For i = 1 To 4
            Banners.Add("uMark" & i & ".png")
        Next


        Dim r As New Random
        Dim rn As Integer = r.Next(0, Banners.Count)
        If rn > Banners.Count - 1 Then rn = 1

        Dim Banner As String = Banners(rn).ToString

        imgBanner.Source = New BitmapImage(New Uri("/ExifPurge;component/Images/Banners/" & Banner, UriKind.Relative))

        If Banner.StartsWith("PhotoJoiner") Then
            ' The query value is the banner's file name without its extension, so the page that
            ' opens identifies the banner that was shown.
            Link = "http://www.photojoiner.example?o=exifpurge-" & Path.GetFileNameWithoutExtension(Banner) & "&utm_source=exifpurge&utm_medium=app&utm_campaign=exifpurge"
        Else
            Link = "http://www.landaren.example/Products/uMark/Default.aspx?o=exifpurge-" & Path.GetFileNameWithoutExtension(Banner) & "&utm_source=exifpurge&utm_medium=app&utm_campaign=exifpurge"
        End If


        btnOK.IsEnabled = False
        ' Starting at 5, the ticks show Wait (4) down to Wait (0), and the sixth tick enables OK,
        ' so OK stays disabled for about six seconds.
        SecLeft = 5
        btnOK.Content = "Wait (" & SecLeft & ")"


        AddHandler timer.Tick, AddressOf timer_Tick
        timer.Interval = New TimeSpan(0, 0, 1)
        timer.Start()
    End Sub

    Private Sub imgBanner_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles imgBanner.MouseLeftButtonDown
        System.Diagnostics.Process.Start(Link)
    End Sub

    Private Sub timer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        If SecLeft > 0 Then
            SecLeft -= 1
            btnOK.Content = "Wait (" & SecLeft & ")"
        Else
            btnOK.Content = "OK"
            btnOK.IsEnabled = True
            timer.Stop()
        End If
    End Sub
End Class
