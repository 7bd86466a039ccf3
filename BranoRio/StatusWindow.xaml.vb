''' <summary>
''' Implements IStatusWindow as a small status window whose interface members pass straight through
''' to the base Window. Callers set Owner, size the window with SetDimensions, update its label with
''' SetText, and show or close it. Cancel only hides the window and does not close it, so the same
''' instance can be shown again later.
''' </summary>
Public Class StatusWindow
    Implements IStatusWindow

#Region " Private Members "

    Private m_DockContainer As EO.Wpf.DockContainer

#End Region

#Region " Public Properties/Methods "

    Public Property Owner() As System.Windows.Window Implements IStatusWindow.Owner
        Get
            Owner = MyBase.Owner
        End Get
        Set(ByVal value As System.Windows.Window)
            MyBase.Owner = value
        End Set
    End Property

    ''' <summary>
    ''' Owner must be set first, because the size is half of the owner's size in each direction; an
    ''' 800 by 600 owner gives a 400 by 300 window.
    ''' </summary>
    Public Sub SetDimensions() Implements IStatusWindow.SetDimensions
        Me.Width = Owner.Width * 0.5
        Me.Height = Owner.Height * 0.5
    End Sub
    Public Sub SetText(ByVal strStatusText As String) Implements IStatusWindow.SetText
        lblStatus.Content = strStatusText
    End Sub

    Public Overloads Sub Show() Implements IStatusWindow.Show
        MyBase.Show()
    End Sub

    Public Overloads Sub Close() Implements IStatusWindow.Close
        MyBase.Close()
    End Sub

#End Region

#Region " Event Handlers "

    Private Sub StatusWindow_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) _
        Handles Me.Loaded

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) _
        Handles cmdCancel.Click

        Me.Hide()
    End Sub

    Private Sub img_AnimationLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim intWidth As Integer
        Dim intHeight As Integer
        ' Sizes the image element to its source's own dimensions, and CInt rounds each value to a
        ' whole number.
        intWidth = CInt(Me.img.Source.Width)
        intHeight = CInt(Me.img.Source.Height)

        Me.img.Width = intWidth
        Me.img.Height = intHeight
    End Sub

#End Region

End Class
