' Stand-in for DevExpress.XtraTab (XtraTabControl, XtraTabPage), written from the project's callers, built on Windows Forms.
Namespace DevExpress.XtraTab

    Public Class XtraTabControl
        Inherits TabControl
    End Class

    Public Class XtraTabPage
        Inherits TabPage

        ''' <summary>The text shown when the mouse rests on the tab (the tab control needs ShowToolTips).</summary>
        Public Property Tooltip As String
            Get
                Return ToolTipText
            End Get
            Set(value As String)
                ToolTipText = value
            End Set
        End Property
    End Class

End Namespace
