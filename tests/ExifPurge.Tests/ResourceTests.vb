Imports System.IO
Imports System.Reflection
Imports System.Resources
Imports Xunit

''' <summary>
''' Reads the WPF resource set of the built exe, as the pack URIs and StartupUri find it.
''' </summary>
Public Class ResourceTests

    <Fact>
    Public Sub PagesAndImagesAreCompiledIntoTheProgram()
        ' The program's exe is looked for in the directory the tests run from.
        Dim exe = Path.Combine(AppContext.BaseDirectory, "ExifPurge.exe")
        Dim keys As New List(Of String)
        ' WPF compiles pages and images into this one embedded resource set, which ResourceReader
        ' then lists entry by entry.
        Using stream = Assembly.LoadFile(exe).GetManifestResourceStream("ExifPurge.g.resources"), reader As New ResourceReader(stream)
            Dim entries = reader.GetEnumerator()
            While entries.MoveNext()
                ' Each key is an entry's path inside that resource set.
                keys.Add(CStr(entries.Key))
            End While
        End Using

        ' Pages are listed by their compiled .baml names and images by their folder paths, all
        ' written in lowercase.
        For Each name In {"mainwindow.baml", "dialogwindow.baml", "images/image.png", "images/checkmark.png",
                          "images/banners/photojoiner1.png", "images/banners/umark1.png", "images/banners/umark2.png",
                          "images/banners/umark3.png", "images/banners/umark4.png"}
            ' A page or image left out of the build fails here.
            Assert.Contains(name, keys)
        Next
    End Sub

End Class
