''' <summary>
''' TETRA Gerät am TETRAcontrol (Idx = radioID, 0 = frei; Mode 0 TMO, 1 DMO).
''' </summary>
Public Class TETRAgeraetClass
    Public Idx As Integer = 0, Mode As Integer = 0
    Public LIP As Integer = 0, RC As Integer = 0, CallOut As Integer = 0, HomeDisplay As Integer = 0
    Public GSSI As String = "", GSSIname As String = "", Name As String = ""

    ''' <summary>
    ''' Eintrag der :KA: Zeile: Idx, GSSI, GSSIname, Name, Mode, LIP, RC, CallOut, HomeDisplay getrennt durch Delimiter2.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Join(Delimiter2, {Idx.ToString, DelimX(GSSI), DelimX(GSSIname), DelimX(Name), Mode.ToString, LIP.ToString, RC.ToString, CallOut.ToString, HomeDisplay.ToString})
    End Function
End Class
