' Plain stand-in for K-Precision, the separate GPS companion program that
' pelritoUtils.ShowPrecisionApp starts: it only starts and ends.
Module Program
    Sub Main()
    End Sub
End Module
