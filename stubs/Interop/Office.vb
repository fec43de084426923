' Stand-in for the Microsoft.Office.Core type library: the ribbon interfaces that Connect
' implements and receives.
Namespace Microsoft.Office.Core

    Public Interface IRibbonExtensibility
        Function GetCustomUI(ByVal RibbonID As String) As String
    End Interface

    Public Interface IRibbonControl
        ReadOnly Property Id As String
    End Interface

End Namespace
