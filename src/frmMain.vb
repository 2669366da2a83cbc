''' <summary>
''' The main window: a command is chosen from clsPiezo's public methods, its arguments are typed
''' separated by spaces, and Send calls it.
''' </summary>
Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Stays Nothing until Load runs; if clsPiezo's constructor throws there, each later Send call
    ''' fails inside the Try and is shown in a message box.
    ''' </summary>
    Private clsPiezoDevice As clsPiezo
    Friend WithEvents cboCommand As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 200}
    Friend WithEvents txtArguments As New TextBox With {.Width = 140}
    Friend WithEvents btnSend As New Button With {.Text = "Send"}

#Region "Form Initialization"
    Public Sub New()
        Try
            Text = "Piezo Control"
            Width = 460
            Height = 80
            Dim pnlMain As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
            pnlMain.Controls.AddRange({cboCommand, txtArguments, btnSend})
            Controls.Add(pnlMain)
        Catch ex As Exception
            MsgBox(ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try
    End Sub

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Try
            clsPiezoDevice = New clsPiezo(Me)
            ' DeclaredOnly with Public and Instance lists only public instance methods that
            ' clsPiezo itself declares, so inherited members such as Object's are left out of the
            ' command list.
            cboCommand.Items.AddRange(Array.ConvertAll(GetType(clsPiezo).GetMethods(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.DeclaredOnly), Function(m) m.Name))
        Catch ex As Exception
            MsgBox(ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try
    End Sub
#End Region

#Region "Form Events"
    Private Sub btnSend_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSend.Click
        Try
            ' Argument text split on spaces with empty entries removed, so "1000.5  50" gives two
            ' strings and empty text gives none; late binding converts them, and a mismatched name
            ' or count throws into the Catch.
            CallByName(clsPiezoDevice, cboCommand.Text, CallType.Method, txtArguments.Text.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries))
        Catch ex As Exception
            MsgBox(ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try
    End Sub
#End Region

End Class
