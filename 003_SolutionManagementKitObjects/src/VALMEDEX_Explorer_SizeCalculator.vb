''' <summary>
''' Turns a byte count into a display value and a binary unit name. GetSizeUnit picks the unit, and
''' GetSizeInUnit divides by 1024 as many times as that unit needs, rounding to two decimals.
''' </summary>
Public Class VALMEDEX_Explorer_SizeCalculator


    Public Function GetSizeUnit(ByVal oSize As Long) As String
        Dim pSize As String = "Bytes"
        ' Each step checks whether the size rounds to at least 1 of the next unit, and Math.Round
        ' rounds halves to even. So 600 bytes (0.586 KB) gives KBytes and a value of 0.59, while
        ' 512 bytes (exactly 0.5 KB) rounds to 0 and stays in Bytes.
        If Math.Round(oSize / 1024, 0) > 0 Then
            If Math.Round((oSize / 1024) / 1024, 0) > 0 Then
                If Math.Round(((oSize / 1024) / 1024) / 1024, 0) > 0 Then
                    pSize = "GBytes"
                Else
                    pSize = "MBytes"
                End If
            Else
                pSize = "KBytes"
            End If
        Else
            pSize = "Bytes"
        End If
        Return pSize
    End Function
    Public Function GetSizeInUnit(ByVal oSize As Long) As String
        Dim pSize As String = "-1"
        Dim pUnit As String = GetSizeUnit(oSize)
        Select Case pUnit
            Case "Bytes"
                pSize = Math.Round(CDec(oSize), 2).ToString
            Case "KBytes"
                pSize = Math.Round(oSize / 1024, 2).ToString
            Case "MBytes"
                pSize = Math.Round((oSize / 1024) / 1024, 2).ToString
            Case "GBytes"
                pSize = Math.Round(((oSize / 1024) / 1024) / 1024, 2).ToString
            Case "TBytes"
                pSize = Math.Round((((oSize / 1024) / 1024) / 1024) / 1024, 2).ToString
        End Select
        Return pSize
    End Function

End Class
