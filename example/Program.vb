''' <summary>
''' Plays the host's part: creates the converter, runs one conversion and prints its result.
''' Example SOURCE DEST E00 [FULL REPORT]
''' </summary>
Module Program

    Sub Main(ByVal vstrArgs() As String)

        Dim lobjCnv As New Ec700to601.Cnv700to601()
        Dim lintRes As Integer

        If vstrArgs.Length >= 5 Then
            lintRes = lobjCnv.Convert(vstrArgs(0), vstrArgs(1), vstrArgs(2), CBool(vstrArgs(3)), CBool(vstrArgs(4)))
        Else
            lintRes = lobjCnv.Convert(vstrArgs(0), vstrArgs(1), vstrArgs(2))
        End If
        Console.WriteLine(lintRes)

    End Sub

End Module
