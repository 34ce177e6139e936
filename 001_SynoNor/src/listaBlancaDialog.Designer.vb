Imports System.ComponentModel
Imports System.Windows.Forms

Partial Class ListaBlancaDialog
    Inherits Form

    Private ReadOnly passport As New TextBox()
    Private ReadOnly status As New Label()
    Private ReadOnly progress As New ProgressBar()
    Private WithEvents add As New Button()
    Private WithEvents cancel As New Button()
    Private WithEvents worker As New BackgroundWorker()

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then worker.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
