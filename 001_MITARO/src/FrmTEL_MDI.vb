Public Class FrmTEL_MDI
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Me.Text = "TEL Modul"
        Me.IsMdiContainer = True
        Me.Size = New Size(1200, 800)
    End Sub

    ''' <summary>
    ''' Zeigt je Teileinsatz des offenen Einsatzes (EDAkt.TELeinsaetze, EIDs durch "$" getrennt)
    ''' ein FrmTEL_Einsatz mit der EID im Tag; neu hinzugekommene beim nächsten Aktivieren.
    ''' Jeden Teileinsatz holt beim Anlegen seines Fensters der Beitritt (1) ganz vom Server (auch
    ''' wenn seit dem Start schon Zeilen dazu kamen); die Zeile gehört zum offenen Einsatz, der so
    ''' beigetreten bleibt.
    ''' </summary>
    Private Sub FrmTEL_MDI_Activated(sender As Object, e As EventArgs) Handles Me.Shown, Me.Activated
        For Each EID As String In Split(EDAkt.TELeinsaetze, "$")
            EID = EID.Trim
            If EID = "" OrElse MdiChildren.Any(Function(f) EID.Equals(f.Tag)) Then Continue For
            If Not EinsatzColl.Contains(EID) Then EinsatzColl.Add(New EDokuClass With {.EID = EID}, EID)
            FrmEDoku.SendeUpdate(1, EID & Delimiter2 & ChatUserName)
            Dim frm As New FrmTEL_Einsatz With {.Tag = EID, .MdiParent = Me}
            frm.Show()
        Next
    End Sub
End Class
