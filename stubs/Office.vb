' Stand-in for Office's ribbon interfaces (Microsoft.Office.Core), with the ribbon and the
' control that Office hands to the add-in's callbacks.
Namespace Microsoft.Office.Core

    Public Interface IRibbonExtensibility
        Function GetCustomUI(ByVal RibbonID As String) As String
    End Interface

    Public Interface IRibbonUI
        Sub InvalidateControl(ByVal ControlID As String)
    End Interface

    Public Interface IRibbonControl
        ReadOnly Property Id As String
    End Interface

    ''' <summary>
    ''' The ribbon handed to onLoad. It records the controls invalidated, whose getEnabled Office
    ''' would call again.
    ''' </summary>
    Public Class RibbonUI
        Implements IRibbonUI

        Public ReadOnly Invalidated As New List(Of String)

        Public Sub InvalidateControl(ByVal ControlID As String) Implements IRibbonUI.InvalidateControl
            Invalidated.Add(ControlID)
        End Sub
    End Class

    Public Class RibbonControl
        Implements IRibbonControl

        Public Sub New(ByVal sId As String)
            Id = sId
        End Sub

        Public ReadOnly Property Id As String Implements IRibbonControl.Id
    End Class

End Namespace
