''' <summary>
''' Shows a live log of operation messages next to a list of chat participants. AddEinsatz turns one
''' incoming message into a row at the top of the details view. UpdateClientListe rebuilds the
''' participant list from the shared ChatClientListe, keeping only clients whose EID matches the
''' open operation EDAkt.
''' </summary>
Public Class FrmLive
    Inherits System.Windows.Forms.Form

    Friend WithEvents lvwEinsatz As ListView
    Friend WithEvents lstChatUsers As ListBox

    Public Sub New()
        Me.Text = "Einsatz!LIVE"
        Me.Size = New Size(800, 400)
        lvwEinsatz = New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True}
        For Each Spalte As String In {"Zeit", "Von", "Typ", "Op", "Daten"}
            lvwEinsatz.Columns.Add(Spalte, If(Spalte = "Daten", 400, 90))
        Next
        lstChatUsers = New ListBox With {.Dock = DockStyle.Right, .Width = 150}
        Me.Controls.Add(lvwEinsatz)
        Me.Controls.Add(lstChatUsers)
    End Sub

    ''' <summary>
    ''' Zeigt die Teilnehmer, die sich im aktuellen Einsatz gemeldet haben.
    ''' </summary>
    Public Sub UpdateClientListe()
        ' Clearing first means repeated calls never duplicate names.
        lstChatUsers.Items.Clear()
        For Each c As EDokuChatClientListeClass In ChatClientListe
            If c.EID = EDAkt.EID Then lstChatUsers.Items.Add(c.ChatUser)
        Next
    End Sub

    Public Sub AddEinsatz(ByVal Zeit As String, ByVal ClientID As String, ByVal Typ As Integer, ByVal Op As String, ByVal Daten As String)
        Dim itm As New ListViewItem(Zeit)
        itm.SubItems.Add(ChatClientName(ClientID))
        itm.SubItems.Add(Typ.ToString)
        itm.SubItems.Add(Op)
        ' Delimiter2-separated fields are joined with " | " so the data reads as one cell.
        itm.SubItems.Add(Daten.Replace(Delimiter2, " | "))
        ' Neueste Meldung oben
        lvwEinsatz.Items.Insert(0, itm)
    End Sub
End Class
