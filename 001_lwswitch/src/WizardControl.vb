''' <summary>
''' The wizard's page host: a TabControl whose tab headers don't show, so that the pages change
''' only through Next and Back.
''' </summary>
Public Class WizardControl
    Inherits System.Windows.Forms.TabControl

    Public Sub New()
        ' Flat buttons of a fixed size one pixel high shrink the header row to nothing, under
        ' Mono as well as on Windows.
        Me.Appearance = TabAppearance.FlatButtons
        Me.ItemSize = New Size(0, 1)
        Me.SizeMode = TabSizeMode.Fixed
    End Sub

    ''' <summary>
    ''' Ctrl+Tab and Ctrl+PageDown would change the page as well; they are left out.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        If Not e.Control Then MyBase.OnKeyDown(e)
    End Sub
End Class
