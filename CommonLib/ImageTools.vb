Imports System.IO
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Module ImageTools

    ''' <summary>
    ''' An image held in this library's Resources folder, by file name.
    ''' </summary>
    Public Function GetResourceBitmapImage(ByVal name As String) As BitmapImage
        Return New BitmapImage(New Uri("pack://application:,,,/Common;component/Resources/" & name))
    End Function

    ''' <summary>
    ''' Downloads the image at the address and puts it on the clipboard.
    ''' </summary>
    Public Sub LoadImageToClipboard(ByVal url As String)
        Using client As New System.Net.WebClient()
            System.Windows.Clipboard.SetImage(LoadBitmapImage(New MemoryStream(client.DownloadData(url))))
        End Using
    End Sub

    Public Function ConvertDrawingImageToWPFImage(ByVal image As System.Drawing.Image) As ImageSource
        Dim stream As New MemoryStream()
        image.Save(stream, System.Drawing.Imaging.ImageFormat.Png)
        stream.Position = 0
        Return LoadBitmapImage(stream)
    End Function

    Private Function LoadBitmapImage(ByVal stream As Stream) As BitmapImage
        Dim bitmap As New BitmapImage()
        bitmap.BeginInit()
        bitmap.CacheOption = BitmapCacheOption.OnLoad
        bitmap.StreamSource = stream
        bitmap.EndInit()
        bitmap.Freeze()
        Return bitmap
    End Function

End Module
