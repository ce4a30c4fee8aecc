''' <summary>
''' Répond, depuis le test, aux fenêtres modales que le programme ouvre (formulaires et boîtes de
''' message) : chaque réponse reçoit à son tour la prochaine fenêtre ouverte et agit dessus.
''' </summary>
Public Class Dialogues
    Implements IDisposable

    Private ReadOnly reponses As New Queue(Of Action(Of Form))
    Private ReadOnly minuterie As New Timer With {.Interval = 150}
    Private ReadOnly traitees As New HashSet(Of Form)

    ''' <summary>Textes des boîtes de message vues, dans l'ordre.</summary>
    Public ReadOnly Messages As New List(Of String)

    Public Sub New(ParamArray actions As Action(Of Form)())
        For Each action In actions
            reponses.Enqueue(action)
        Next
        AddHandler minuterie.Tick, AddressOf Verifier
        minuterie.Start()
    End Sub

    Private Sub Verifier(sender As Object, e As EventArgs)
        Dim fenetre = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible AndAlso Not traitees.Contains(f))
        If fenetre Is Nothing OrElse reponses.Count = 0 Then Return
        traitees.Add(fenetre)
        If EstMessage(fenetre) Then Messages.Add(TexteMessage(fenetre))
        reponses.Dequeue()(fenetre)
    End Sub

    Public Shared Function EstMessage(fenetre As Form) As Boolean
        Return fenetre.GetType().Name = "MessageBoxForm"
    End Function

    Public Shared Function TexteMessage(fenetre As Form) As String
        Dim champ = fenetre.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Return fenetre.Text & " : " & CStr(champ.GetValue(fenetre))
    End Function

    ''' <summary>Ferme la boîte de message avec le bouton donné.</summary>
    Public Shared Function Repondre(resultat As DialogResult) As Action(Of Form)
        Return Sub(fenetre) fenetre.DialogResult = resultat
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        minuterie.Dispose()
    End Sub
End Class
