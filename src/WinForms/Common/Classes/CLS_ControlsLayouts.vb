Imports LORVAVEX.PROCNASA.DataAccess

Namespace Global.LORVAVEX.MINETRA.WinForms.Common.Classes

    ''' <summary>Layouts of controls stored per form, control and key (table eBookControlsLayouts).</summary>
    Public Class CLS_ControlsLayouts

        ''' <summary>The stored layout, "" when there is none.</summary>
        Public Shared Function GetLayoutXml(formName As String, controlName As String, key As String) As String
            Dim v = SqlHelper.ExecuteScalar("SELECT LayoutXml FROM eBookControlsLayouts WHERE FormName = @p0 AND ControlName = @p1 AND [Key] = @p2",
                                            If(formName, ""), If(controlName, ""), If(key, ""))
            Return If(v Is Nothing OrElse IsDBNull(v), "", v.ToString)
        End Function

        ''' <summary>
        ''' Applies the stored layout, when there is one, to the layout's tabbed groups:
        ''' &lt;Layout&gt;&lt;TabbedGroup Name="..." Selected="page"&gt;&lt;Page Name="..."/&gt;...&lt;/TabbedGroup&gt;&lt;/Layout&gt;
        ''' puts the listed pages in that order, drops the pages it does not list and selects Selected.
        ''' </summary>
        Public Shared Sub RestoreLayout(formName As String, controlName As String, key As String, layout As DevExpress.XtraLayout.LayoutControl)
            Dim xml = GetLayoutXml(formName, controlName, key)
            If xml.Trim = "" OrElse layout Is Nothing Then Return
            For Each saved In XElement.Parse(xml).Elements("TabbedGroup")
                Dim tabbed = TryCast(layout.Items.FindByName(saved.@Name), DevExpress.XtraLayout.TabbedControlGroup)
                If tabbed Is Nothing Then Continue For
                Dim order = saved.Elements("Page").Select(Function(p) p.@Name).ToList()
                For Each page In tabbed.TabPages.Where(Function(p) Not order.Contains(p.Name))
                    tabbed.RemoveTabPage(page)
                Next
                For Each name In order
                    Dim page = tabbed.TabPages.FirstOrDefault(Function(p) p.Name = name)
                    If page IsNot Nothing Then tabbed.InsertTabPage(order.IndexOf(name), page)
                Next
                tabbed.SelectedTabPage = tabbed.TabPages.FirstOrDefault(Function(p) p.Name = saved.@Selected)
            Next
        End Sub

    End Class

End Namespace
