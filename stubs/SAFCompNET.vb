' Stand-in for the host program's SDK (namespace Mellaria.SAF.SAFCompNET): the messages form, a
' Windows Forms form with one read-only multiline text box that holds Messages. Runs here have no
' person at the screen (Xvfb), so ShowDialog prints the messages to the console and returns OK.
Imports System.Windows.Forms

Namespace Mellaria.SAF.SAFCompNET

    Public Class frmImpMessagesBase
        Inherits Form

        Private ReadOnly txtMessages As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill}

        Public Sub New()
            Text = "Messages"
            Width = 640
            Height = 400
            Controls.Add(txtMessages)
        End Sub

        Public Shadows Function ShowDialog() As DialogResult
            Console.WriteLine(Text & ":" & vbCrLf & Messages)
            Return DialogResult.OK
        End Function

        Public Property Messages As String
            Get
                Return txtMessages.Text
            End Get
            Set(value As String)
                txtMessages.Text = value
            End Set
        End Property
    End Class

End Namespace
