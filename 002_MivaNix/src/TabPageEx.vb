''' <summary>
''' A tab page whose close button is drawn and hit-tested by the owning TabControl.
''' </summary>
Public Class TabPageEx
    Inherits TabPage

#Region "Variables"

    Private closeButtonVisible_ As Boolean

#End Region

#Region "Properties"

    Public Property CloseButtonVisible() As Boolean
        Set(ByVal value As Boolean)
            closeButtonVisible_ = value
            ' Force a paint by invalidating the TabControl
            Dim owner As TabControl = TryCast(Parent, TabControl)
            If owner IsNot Nothing Then
                ' Only the close-button area is repainted. Pages outside a MivaNix TabControl get
                ' no repaint here.
                owner.Invalidate(owner.GetTabCloseButtonRect(owner.TabPages.IndexOf(Me)))
            End If
        End Set
        Get
            Return closeButtonVisible_
        End Get
    End Property
#End Region

#Region "Methods"

    Public Sub New()

    End Sub

    Public Sub New(ByVal text As String)
        MyBase.New(text)
    End Sub

#End Region

End Class
