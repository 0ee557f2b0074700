''' <summary>
''' UserControl: CTRL_FIELDBASE
''' </summary>
''' <remarks>
''' Creada: 23/Diciembre/2008
''' Modificada: 08/Enero/2011
''' </remarks>
Partial Public Class CTRL_FIELDBASE
    Inherits DevExpress.XtraEditors.XtraUserControl

    ''' <summary>
    ''' The wrapped field control; its Editor is moved into this control, and its Field metadata
    ''' drives layout and caption.
    ''' </summary>
    Private m_FieldBase As CTRL_BASE

    Public Sub New(ByVal FieldBase As CTRL_BASE)
        InitializeComponent()
        m_FieldBase = FieldBase
        ' AddControl runs in the constructor, so the editor is placed as soon as the wrapper
        ' exists.
        AddControl()
    End Sub

#Region "Public_Methods"
    Public Sub AddControl()
        m_FieldBase.Editor.Dock = DockStyle.Fill

        ' This is an exact type match, so only a plain CheckEdit has its own text cleared and
        ' relies on the layout caption instead.
        If m_FieldBase.Editor.GetType() = GetType(DevExpress.XtraEditors.CheckEdit) Then
            m_FieldBase.Editor.Text = String.Empty
        End If

        If m_FieldBase.Field.FieldType = "NUMERO" Then
            If m_FieldBase.Field.LinkToBook > 0 Then
                Dim LnkNumero = TryCast(m_FieldBase, CTRL_NUMERO)
                If LnkNumero IsNot Nothing Then
                    ' Only direct children of the CTRL_NUMERO are searched; adding the found link
                    ' here takes it out of that control, because a WinForms control has one
                    ' parent.
                    Dim LnkObjects() As Control = LnkNumero.Controls.Find("lnkNumero", False)
                    If LnkObjects IsNot Nothing AndAlso LnkObjects.Length > 0 Then
                        Controls.Add(LnkObjects(0))
                    End If
                End If
            End If
        End If

        ' The editor is added after any link label.
        Controls.AddRange(New Control() {m_FieldBase.Editor})
    End Sub

    ''' <summary>
    ''' Obtiene en Item de un campo sin Texto
    ''' </summary>
    ''' <returns>Retorna el Item para ser insertado en un LayoutControl</returns>
    ''' <remarks>
    ''' Creada: 20/Mayo/2011
    ''' Modificada: 20/Mayo/2011
    ''' </remarks>
    Public Function GetLayoutItem() As DevExpress.XtraLayout.LayoutControlItem
        ' Negative stored coordinates are clamped to zero.
        Me.Location = New System.Drawing.Point(Math.Max(0, m_FieldBase.Field.Coord_X), Math.Max(0, m_FieldBase.Field.Coord_Y))
        Dim LnkNumero = TryCast(m_FieldBase, CTRL_NUMERO)
        If LnkNumero IsNot Nothing Then
            LnkNumero.lnkNumero.Location = New Point(0, 0)
            LnkNumero.lnkNumero.Dock = DockStyle.Left
            LnkNumero.lnkNumero.TextAlign = ContentAlignment.MiddleLeft
        End If
        If m_FieldBase.Field.FieldType = "TEXTO" AndAlso m_FieldBase.Field.MultiLine Then
            ' A width of 0 in MaximumSize leaves the width unlimited, so only the height is fixed.
            ' The minimum lifts small widths, for example a stored Width of -5 becomes 0 and then
            ' 100.
            MinimumSize = New System.Drawing.Size(100, 60)
            MaximumSize = New System.Drawing.Size(0, 60)
            Me.Size = New System.Drawing.Size(Math.Max(0, m_FieldBase.Field.Width), 60)
        Else
            MinimumSize = New System.Drawing.Size(100, 20)
            MaximumSize = New System.Drawing.Size(0, 20)
            Me.Size = New System.Drawing.Size(Math.Max(0, m_FieldBase.Field.Width), 20)
        End If
        Dim lci As New DevExpress.XtraLayout.LayoutControlItem
        ' BeginInit and EndInit group the property changes made between them.
        lci.BeginInit()
        lci.Control = Me
        lci.Name = m_FieldBase.Field.FieldName & "LayoutControlItem"
        lci.Text = m_FieldBase.Field.Description
        lci.TextVisible = True

        lci.CustomizationFormText = lci.Text
        lci.AppearanceItemCaption.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        lci.AppearanceItemCaption.Font = m_FieldBase.lblFieldDescription.Font
        lci.Padding = New DevExpress.XtraLayout.Utils.Padding(0, 10, 0, 1)
        lci.Location = Me.Location
        If m_FieldBase.Field.isMandatory Then
            ' A red caption marks a mandatory field.
            lci.AppearanceItemCaption.ForeColor = System.Drawing.Color.Red
        End If
        If m_FieldBase.Field.FieldType = "NUMERO" Then
            If m_FieldBase.Field.LinkToBook > 0 Then
                ' A single space leaves the caption visible but blank, since the link label shows
                ' at the left. CustomizationFormText keeps the description set earlier.
                lci.Text = " "
            End If
        End If
        lci.EndInit()

        Return lci
    End Function
#End Region
End Class
