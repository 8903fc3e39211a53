' ConditionalResultLoad holds a replacement UI identifier and the container split from it. The
' first read of either property loads the identifier from a weakly held navigator, unless a value
' was already set. Setting ReplacementUI marks it as set, so later reads skip the navigator.
Imports VELTADOR.Storage

Public Class ConditionalResultLoad

#Region "Private Variables"

    ''' <summary>
    ''' Must be assigned before either property is read, since NavigatorObject reads its Target
    ''' directly.
    ''' </summary>
    Friend WeakNavigator As WeakReference = Nothing
    Private _replacementUI As String = String.Empty
    Private _replacementContainer As String = String.Empty
    Private _replacementUISet As Boolean = False

#End Region

#Region "Properties"

    Private ReadOnly Property NavigatorObject() As Navigator
        Get
            Return CType(WeakNavigator.Target, Navigator)
        End Get
    End Property

    Public Property ReplacementUI() As String
        Get

            If Not _replacementUISet Then

                Dim objNavigator As Navigator = NavigatorObject

                If Not objNavigator Is Nothing Then
                    ' Going through the setter also fills the container and sets the flag; if the
                    ' navigator is gone, nothing is set and the next read tries again.
                    Me.ReplacementUI = objNavigator.ReplacementUI
                End If

            End If

            Return _replacementUI

        End Get
        Set(ByVal value As String)

            Dim strContainer As String = String.Empty

            _replacementUI = value
            _replacementUISet = True

            If Not String.IsNullOrEmpty(_replacementUI) Then
                ' The container lands in the field; the third output stays in the local and is
                ' discarded.
                VELTADORUtility.SplitURID(value, _replacementContainer, strContainer, "")
            Else
                _replacementContainer = String.Empty
            End If

        End Set
    End Property

    Public ReadOnly Property ReplacementContainer() As String
        Get
            If Not _replacementUISet Then
                ' Read only for its side effect of loading the identifier and container.
                Dim str As String = ReplacementUI
            End If
            Return _replacementContainer
        End Get
    End Property

#End Region

End Class
