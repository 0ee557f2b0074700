Namespace Global.LORVAVEX.PROCNASA.BackgroundTask

    ''' <summary>
    ''' Holds one step reported to a callback. For example, the button loader sends StepCustom
    ''' "SHOWPROCESSBUTTONS" with the panels in Obj, or "ERROR" with the message in StrValue.
    ''' </summary>
    Public Class CLS_BackgroundResponseInfo
        Public Property StepCustom As String = ""
        Public Property StrValue As String = ""
        Public Property Obj As Object
    End Class

    Public Class CLS_BackgroundResponse
        Inherits EventArgs

        Public Property Response As CLS_BackgroundResponseInfo

        Public Sub New(response As CLS_BackgroundResponseInfo)
            Me.Response = response
        End Sub
    End Class

    ''' <summary>
    ''' Create it on the UI thread: FireEvent, called from any thread, raises GralCallBack on the
    ''' thread that created it (SynchronizationContext.Send, so FireEvent waits for the handler).
    ''' </summary>
    Public Class CLS_BackgroundCallBack
        ''' <summary>
        ''' Captured once, from the thread that runs the constructor. On a thread without a context
        ''' it is Nothing, and FireEvent then raises the event on whichever thread calls it.
        ''' </summary>
        Private ReadOnly m_Context As System.Threading.SynchronizationContext = System.Threading.SynchronizationContext.Current

        Public Event GralCallBack(sender As Object, e As CLS_BackgroundResponse)

        Public Sub FireEvent(info As CLS_BackgroundResponseInfo)
            Dim args As New CLS_BackgroundResponse(info)
            ' When the caller is already on the captured context, the event is raised directly
            ' without marshaling.
            If m_Context Is Nothing OrElse System.Threading.SynchronizationContext.Current Is m_Context Then
                RaiseEvent GralCallBack(Me, args)
            Else
                ' Send blocks the calling thread until every handler has returned, so the creating
                ' thread must not be waiting on that caller at the same time.
                m_Context.Send(Sub(state) RaiseEvent GralCallBack(Me, args), Nothing)
            End If
        End Sub
    End Class

End Namespace

Namespace Global.LORVAVEX.PROCNASA.Controls

    ''' <summary>A "loading" panel with a caption and a description laid over the whole parent.</summary>
    Public Class CTRL_LoadingSplash
        Public Enum eLoadingType
            Circle
        End Enum

        Private ReadOnly m_Parent As Control
        Private ReadOnly m_Panel As Panel
        Private ReadOnly m_Caption As Label
        Private ReadOnly m_Description As Label

        Public Sub New(parent As Control, type As eLoadingType)
            m_Parent = parent
            ' The panel starts hidden and fills its parent. It is added to the parent at once, so
            ' Show only has to reveal it and bring it to the front.
            m_Panel = New Panel With {.Dock = DockStyle.Fill, .BackColor = SystemColors.Control, .Visible = False}
            m_Caption = New Label With {.Dock = DockStyle.Top, .Height = 40, .TextAlign = ContentAlignment.BottomCenter,
                                        .Font = New Font(SystemFonts.DefaultFont.FontFamily, 12.0!, FontStyle.Bold), .Text = "Espere un momento"}
            m_Description = New Label With {.Dock = DockStyle.Top, .Height = 30, .TextAlign = ContentAlignment.TopCenter, .Text = "Cargando..."}
            ' Both labels dock Top. The caption, added last, is docked first and so stands above
            ' the description.
            m_Panel.Controls.Add(m_Description)
            m_Panel.Controls.Add(m_Caption)
            ' With no parent, the panel is never placed anywhere, yet Show and Hide still run
            ' without error.
            If m_Parent IsNot Nothing Then m_Parent.Controls.Add(m_Panel)
        End Sub

        Public Sub Show()
            m_Panel.Visible = True
            m_Panel.BringToFront()
            ' Refresh paints at once, so the panel appears even when the UI thread goes straight
            ' into long work without handling messages.
            m_Panel.Refresh()
        End Sub

        Public Sub Show(caption As String, description As String)
            ' A Nothing caption or description becomes an empty label, not the default text.
            m_Caption.Text = If(caption, "")
            m_Description.Text = If(description, "")
            Show()
        End Sub

        Public Sub Hide()
            m_Panel.Visible = False
        End Sub
    End Class

End Namespace
