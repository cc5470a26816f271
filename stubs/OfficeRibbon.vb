' Stand-in for the Office ribbon of Visual Studio Tools for Office, which this machine lacks. The
' classes carry the full type names that LocalizationManager.ApplyRibbon looks for, with only the
' members that LocalizationManager.LoadRibbon and SaveRibbon use.
Namespace Microsoft.Office.Tools.Ribbon

    ''' <summary>A ribbon: its name and its tabs.</summary>
    Public Class Ribbon
        Public Property Name As String = ""
        Public ReadOnly Property Tabs As New List(Of RibbonTabImpl)
    End Class

    Public Class RibbonTabImpl
        Public Property Name As String = ""
        Public Property Label As String = ""
        Public ReadOnly Property Groups As New List(Of RibbonGroupImpl)
    End Class

    Public Class RibbonGroupImpl
        Public Property Name As String = ""
        Public Property Label As String = ""
        Public ReadOnly Property Items As New List(Of Object)
    End Class

    Public Class RibbonButtonImpl
        Public Property Name As String = ""
        Public Property Label As String = ""
        Public Property ScreenTip As String = ""
        Public Property SuperTip As String = ""
    End Class

End Namespace
