''' <summary>
''' Builds strings from the current date, time and a random number. StringCurTimeRndHex joins hex
''' fields and pads or cuts them to 18 characters, while StringCurTimeRndDigits joins fixed-width
''' decimal fields and a 4-digit RndRange suffix.
''' </summary>
Module m_RndFileName

    Public Function StringCurTimeRndHex() As String
        Dim m_ND As DateTime = Now
        Randomize()
        Dim IL As Integer,Tot As String
        Tot = Hex(m_ND.Year) & Hex(m_ND.Month) & Hex(m_ND.Day) & Hex(m_ND.Hour) & Hex(m_ND.Minute) & Hex(m_ND.Second) & Hex(m_ND.Millisecond) & Hex(CInt(Rnd(999) * 1000) - 1)
        IL = Len(Tot)
        If IL > 18 Then
            Tot = Left(Tot, 18)
        ElseIf IL < 18 Then
            ' Pads with Tot's own last characters, so 15 characters gain a copy of their last 3.
            Tot = Tot & Right(Tot, 18 - IL)
        End If
        Return Tot
    End Function
    Public Function StringCurTimeRndDigits() As String
        Dim m_ND As DateTime = Now
        Return String.Format("{0:D2}{1:D2}{2:D4}{3:D2}{4:D2}{5:D2}{6:D3}{7:D4}", m_ND.Day, m_ND.Month, m_ND.Year, m_ND.Hour, m_ND.Minute, m_ND.Second, m_ND.Millisecond, RndRange(1000, 9999))
    End Function
    Public Function RndRange(ByVal lowerbound As Integer, ByVal upperbound As Integer) As Integer
        Randomize()
        ' Rnd lies in [0,1), so Floor gives 0 to (upper - lower), and adding lowerbound makes the
        ' range inclusive: 1000 and 9999 give one of 9000 values.
        Return CInt(Math.Floor((upperbound - lowerbound + 1) * Rnd())) + lowerbound
    End Function

End Module
