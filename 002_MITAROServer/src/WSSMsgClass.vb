''' <summary>
''' Liest den ersten WebSocket-Frame aus einem Puffer (ein Zeichen = ein Byte).
''' Type = Opcode (1 Text, 8 Close, 9 Ping, 10 Pong), -1 = unvollständig; PacketLen = Kopf + Nutzdaten
''' bzw. die benötigte Länge; Text = Nutzdaten als UTF-8.
''' </summary>
Public Class WSSMsgClass

    Public Type As Integer = -1
    Public PacketLen As Integer = 0
    Public Text As String = ""

    Public Sub New(ByVal Data As String)
        PacketLen = 2
        If Data.Length < 2 Then Exit Sub
        Dim L7 As Integer = AscW(Data(1)) And 127
        Dim Maske As Boolean = (AscW(Data(1)) And 128) <> 0
        Dim Kopf As Integer = 2 + If(L7 = 126, 2, If(L7 = 127, 8, 0)) + If(Maske, 4, 0)
        PacketLen = Kopf
        If Data.Length < Kopf Then Exit Sub
        Dim Laenge As Long = L7
        If L7 >= 126 Then
            Laenge = 0
            For i As Integer = 2 To If(L7 = 126, 3, 9)
                Laenge = (Laenge << 8) Or (AscW(Data(i)) And 255)
            Next
        End If
        PacketLen = CInt(Math.Min(Kopf + Laenge, Integer.MaxValue))
        If Data.Length < PacketLen Then Exit Sub
        Dim B(CInt(Laenge) - 1) As Byte
        For i As Integer = 0 To B.Length - 1
            B(i) = CByte(AscW(Data(Kopf + i)) And 255)
            If Maske Then B(i) = B(i) Xor CByte(AscW(Data(Kopf - 4 + (i Mod 4))) And 255)
        Next
        Text = System.Text.Encoding.UTF8.GetString(B)
        Type = AscW(Data(0)) And 15
    End Sub

End Class
