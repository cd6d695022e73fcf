' Stand-in for Internet Explorer's automation object (SHDocVw), a host program that can't be had
' here: a plain Windows Forms window that shows the address it is sent to and loads no page.
Namespace Global.SHDocVw
    Public Enum tagREADYSTATE
        READYSTATE_COMPLETE = 4
    End Enum

    Public Class InternetExplorer
        Inherits Form
        Public Event OnQuit()
        Private ReadOnly pAddress As New TextBox With {.Dock = DockStyle.Top, .ReadOnly = True}
        Private ReadOnly pMenu As New MenuStrip
        Public Property ReadyState As tagREADYSTATE
        Public Property Busy As Boolean

        Public Sub New()
            Controls.Add(pAddress)
            pMenu.Items.Add("File")
            Controls.Add(pMenu)
        End Sub

        Public ReadOnly Property Application As Object
            Get
                Return Me
            End Get
        End Property

        Public Property AddressBar As Boolean
            Get
                Return pAddress.Visible
            End Get
            Set(value As Boolean)
                pAddress.Visible = value
            End Set
        End Property

        Public Property MenuBar As Boolean
            Get
                Return pMenu.Visible
            End Get
            Set(value As Boolean)
                pMenu.Visible = value
            End Set
        End Property

        Public Property Resizable As Boolean
            Get
                Return FormBorderStyle = FormBorderStyle.Sizable
            End Get
            Set(value As Boolean)
                FormBorderStyle = If(value, FormBorderStyle.Sizable, FormBorderStyle.FixedSingle)
                MaximizeBox = value
            End Set
        End Property

        Public Sub Navigate2(url As String)
            Text = url
            pAddress.Text = url
            ' Real Internet Explorer reaches READYSTATE_COMPLETE only after the page has loaded
            ' and reports Busy while loading; this stub sets COMPLETE at once and never sets Busy,
            ' so polling ends immediately.
            ReadyState = tagREADYSTATE.READYSTATE_COMPLETE
        End Sub

        Public Sub Quit()
            If Visible Then Close() Else RaiseEvent OnQuit()
        End Sub

        Private Sub InternetExplorer_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
            RaiseEvent OnQuit()
        End Sub
    End Class
End Namespace
