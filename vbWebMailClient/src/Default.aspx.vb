Imports System.Web.UI.WebControls

''' <summary>
''' Mailbox page. Button1 connects, logs in and lists messages; Button2 logs out and disconnects.
''' Status lines are appended to txtMessages.
''' </summary>
Public Class WebForm1
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents Table2 As System.Web.UI.WebControls.Table
    Protected WithEvents txtMessages As System.Web.UI.WebControls.Label
    Protected WithEvents Button2 As System.Web.UI.WebControls.Button
    Protected WithEvents txtPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents Button1 As System.Web.UI.WebControls.Button
    Protected WithEvents txtUserName As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtServer As System.Web.UI.WebControls.TextBox

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' ASP.NET builds a new page for each request; Page_Load swaps this object for the one kept in
    ''' the session state, so a click reaches the connection that an earlier click opened.
    ''' </summary>
    Dim objPop As New vbMail.Pop3Client

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Session("objPop") Is Nothing Then Session("objPop") = objPop
        objPop = Session("objPop")
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Login is tried only after isConnect reports success, and the list is loaded only after
        ' login succeeds.
        objPop.connect(txtServer.Text)
        If (objPop.isConnect) Then
            ' Each status line is added to the label's existing text, which the label keeps across
            ' postbacks, so the log grows with each click.
            txtMessages.Text = txtMessages.Text & "UTENTE CONNESSO" & vbNewLine
            If (objPop.login(txtUserName.Text, txtPassword.Text)) Then
                txtMessages.Text = txtMessages.Text & "Login effettuato con successo" & vbNewLine
                loadMessages()

            Else
                txtMessages.Text = txtMessages.Text & "ERRORE NEL LOGIN" & vbNewLine
            End If
        Else
            txtMessages.Text = txtMessages.Text & "UTENTE NON CONNESSO" & vbNewLine
        End If
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        objPop.logOut()
        objPop.closeConnection()

        txtMessages.Text = txtMessages.Text & "UTENTE DISCONNESSO" & vbNewLine
    End Sub

    ''' <summary>
    ''' Adds one row per message to Table2. These rows are added in code and are gone on the next
    ''' postback unless rebuilt.
    ''' </summary>
    Private Sub loadMessages()
        objPop.mailboxStats()

        Dim row As Integer
        Dim objCell, objCell2, objCell3 As TableCell
        Dim objRow As TableRow

        ' Message numbers start at 1. With zero messages the loop does not run and no rows are
        ' added.
        For row = 1 To objPop.intMessageCount
            objPop.getMailHeader(row)

            objRow = New TableRow
            objCell = New TableCell
            objCell.Text = row.ToString

            objCell2 = New TableCell
            ' The subject comes from the mail server and cell text is written to the page as
            ' markup, so it is HTML-encoded first.
            objCell2.Text = Server.HtmlEncode(objPop.strSubject)

            objCell3 = New TableCell
            objCell3.Text = objPop.messageSize(row).ToString & " byte"

            objRow.Cells.Add(objCell)
            objRow.Cells.Add(objCell2)
            objRow.Cells.Add(objCell3)

            Table2.Rows.Add(objRow)
        Next
    End Sub
End Class
