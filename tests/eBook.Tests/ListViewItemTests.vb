Imports LORVAVEX.MINETRA.WinForms.eBOOK
Imports LORVAVEX.MINETRA.WinForms.Forms

''' <summary>
''' Checks that CLS_ListViewItem copies the properties of a header control and of a detail column,
''' and that each item adds one ListView row showing its description, a section letter and an image
''' index.
''' </summary>
Public Class ListViewItemTests

    <Fact>
    Public Sub ListsAHeaderControlAndADetailColumn()
        Dim list As New ListView
        Dim control As New CLS_Controles With {.Descripcion = "Cliente", .TipoCampo = "Texto", .Nombre = "CLIENTE", .Formula = "", .Multilinea = True, .esCampoBase = "1", .OrdenCalculo = 3}
        Dim headerItem As New CLS_ListViewItem(False)
        headerItem.setPropertiesAsThisControl(control)
        headerItem.addItem(list)

        Dim column As New CLS_TextBoxColumn With {.Descripcion = "Importe", .TipoCampo = "Numero", .Nombre = "IMPORTE", .NombreColumna = "IMPORTE", .Formula = "[CANTIDAD]*[PRECIO]"}
        Dim detailItem As New CLS_ListViewItem(False)
        detailItem.setPropertiesAsThisColumn(column)
        detailItem.addItem(list)

        Assert.Equal(2, list.Items.Count)
        ' The header control's row shows "E" and image index 1.
        Assert.Equal({"Cliente", "E", "1"}, {list.Items(0).Text, list.Items(0).SubItems(1).Text, CStr(list.Items(0).ImageIndex)})
        Assert.True(headerItem.Multilinea)
        Assert.Equal("1", headerItem.EsCampoBase)
        Assert.Equal(3, headerItem.OrdenCalculo)
        ' The detail column's row shows "D" and image index 3, and the item keeps the column name
        ' and the formula.
        Assert.Equal({"Importe", "D", "3"}, {list.Items(1).Text, list.Items(1).SubItems(1).Text, CStr(list.Items(1).ImageIndex)})
        Assert.Equal("IMPORTE", detailItem.NombreColumna)
        Assert.Equal("[CANTIDAD]*[PRECIO]", detailItem.Formula)
    End Sub

End Class
