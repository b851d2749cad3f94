' Usage: Example.exe ID FOLDER NAME
Module Program

    Function Main(args As String()) As Integer
        Dim control As New SAPGUIControl.SAPGUIControl()
        ' Needs all three arguments; with fewer, indexing args throws before any capture starts.
        If control.ScrollCapture(args(0), args(1), args(2)) Then
            Console.WriteLine(control.ImageFileName)
            Return 0
        End If
        ' On failure, prints the error and exits with 1, not 0.
        Console.WriteLine(control.ErrMessage)
        Return 1
    End Function

End Module
