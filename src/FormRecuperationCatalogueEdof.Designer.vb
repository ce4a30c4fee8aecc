Imports Microsoft.Web.WebView2.WinForms

Partial Class FormRecuperationCatalogueEdof
    Inherits Form

    Private ReadOnly browser As New WebView2
    Private ReadOnly startButton As New Button
    Private ReadOnly statusLabel As New Label
    Private ReadOnly progressLabel As New Label
    Private ReadOnly siretLabel As New Label
    Private ReadOnly progressBar As New ProgressBar
    Private ReadOnly cancelActionButton As New Button
    Private ReadOnly helpLink As New LinkLabel

End Class
