''' <summary>
''' Runs find, replace and replace-all on the rich text box COGOEDIT.Text1 by moving that box's
''' selection and overwriting the selected text. whereat holds the index of the last match, or -1,
''' and lastcommand records the last button used; Replace reads both to decide whether to search
''' again first. The search and replace strings are saved when the dialog deactivates and put back
''' when it activates again.
''' </summary>
Public Class Dialog1
    ''' <summary>
    ''' Holds the index of the last match, or -1 after a failed, empty or finished search.
    ''' </summary>
    Private whereat As Integer = -1
    Private lastcommand As String = ""
    ''' <summary>
    ''' These are Shared, so the typed strings outlive a single instance of the dialog.
    ''' </summary>
    Private Shared findwhat As String
    Private Shared replacewith As String
    Private Sub btnfind_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFind.Click

        findwhat = TextBox1.Text
        Dim start As Integer
        Dim findoptions As RichTextBoxFinds

        ' If the caret still sits on the last match, the search starts one character later so the
        ' same match is not returned again. For example, a match at 10 with SelectionStart 10
        ' resumes the search at 11.
        If whereat = COGOEDIT.Text1.SelectionStart Then
            start = 1
        Else
            start = 0
        End If

        findoptions = RichTextBoxFinds.None
        If CheckBox1.Checked Then
            findoptions = findoptions Or RichTextBoxFinds.WholeWord
        End If
        If CheckBox2.Checked Then
            findoptions = findoptions Or RichTextBoxFinds.MatchCase
        End If

        ' An empty search string runs no search and only clears whereat.
        If findwhat <> "" Then
            ' Find returns -1 when there is no match, and that value is stored in whereat too.
            whereat = COGOEDIT.Text1.Find(findwhat, COGOEDIT.Text1.SelectionStart + start, findoptions)
            If whereat >= 0 Then
                COGOEDIT.Text1.SelectionStart = whereat
                COGOEDIT.Text1.SelectionLength = Len(findwhat)
                BringToFront()
                COGOEDIT.Focus()
            Else
                MsgBox("text not found")
            End If
        Else
            whereat = -1
        End If

        lastcommand = "find"


    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub Dialog1_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        TextBox1.Focus()
        TextBox1.Text = findwhat
        TextBox2.Text = replacewith
    End Sub

    Private Sub Dialog1_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        findwhat = TextBox1.Text
        replacewith = TextBox2.Text
    End Sub

    Private Sub Dialog1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        TextBox1.Focus()
    End Sub

    Private Sub btnfind_DragEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles btnFind.DragEnter

    End Sub

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub Dialog1_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel

    End Sub
    Private Sub btnReplace_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReplace.Click

        If lastcommand <> "find" Then
            ' if lastcommand is not find
            ' then find next occurence
            btnfind_Click(sender, New System.EventArgs())
        End If
        ' Runs only when a match is recorded, and overwrites whatever text is selected at that
        ' moment.
        If whereat > -1 Then
            COGOEDIT.Text1.SelectedText = TextBox2.Text
            ' The match is gone, so the next find starts at the caret, even where an empty
            ' replacement left it at the old match start.
            whereat = -1
        End If


        lastcommand = "replace"


    End Sub

    Private Sub btnReplaceAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReplaceAll.Click
        Dim numchanges As Integer = 0

        If TextBox1.Text <> "" Then
            ' Any value of 0 or more just lets the loop start, and the search restarts from the
            ' top of the text.
            whereat = 1
            COGOEDIT.Text1.SelectionStart = 0

            While whereat >= 0
                ' Uses TextBox1 directly and ignores the whole-word and match-case boxes.
                whereat = COGOEDIT.Text1.Find(TextBox1.Text, COGOEDIT.Text1.SelectionStart, RichTextBoxFinds.None)
                If whereat >= 0 Then
                    numchanges = numchanges + 1
                    COGOEDIT.Text1.SelectionStart = whereat
                    COGOEDIT.Text1.SelectionLength = Len(TextBox1.Text)
                    COGOEDIT.Text1.SelectedText = (TextBox2.Text)
                    ' Continues after the inserted text, so a replacement that contains the search
                    ' text is not matched again. For example, replacing "a" with "aa" at 0 resumes
                    ' the search at 2.
                    COGOEDIT.Text1.SelectionStart = Len(TextBox2.Text) + whereat  ' move to end of replacement
                End If
            End While
        End If

        ' With an empty search string nothing runs, and this reports 0 changes.
        MsgBox(CStr(numchanges) + " changes made")

        lastcommand = "replaceall"
    End Sub

    Private Sub cancel_button_Click1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cancel_button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class
