''' <summary>
''' Sets up a menu window from the launcher's space-separated command line, with a title built from
''' chosen words and today's date, and closes the launching form once the menu itself closes.
''' </summary>
Public Class FRMMENU

    Private oLauncher As Form

    Public Function InitMenu(ByVal strParam As String, ByVal strPathAgg As String, ByVal oParent As Form, ByVal oArg As Object, ByVal strDirP As String) As Boolean
        Dim strParole() As String = strParam.Split(" "c)
        Dim strTitolo As String = ""
        ' profilo, ditta, utente: la password (2a parola) non si mostra
        For Each i As Integer In New Integer() {3, 2, 0}
            ' The words are taken as profile, company, user; index 1 is skipped. A word that is
            ' missing or "." is left out, so ". . . Business" gives "Business - " followed by the
            ' date.
            If i < strParole.Length AndAlso strParole(i) <> "." AndAlso strParole(i) <> "" Then
                strTitolo = strTitolo & strParole(i).Replace("*§§§*§§§*", " ") & " - "
            End If
        Next
        Me.Text = strTitolo & Date.Today.ToShortDateString
        lblDir.Text = strDirP
        oLauncher = oParent
        Return True
    End Function

    Private Sub FRMMENU_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        ' oLauncher is set only by InitMenu, so InitMenu has to run before this form closes.
        oLauncher.Close()
    End Sub

End Class
