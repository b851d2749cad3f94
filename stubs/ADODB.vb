' Stand-in for ADODB.Stream, the COM stream that writes the window's hard copy to a file.
' Mono's CreateObject("ADODB.Stream") finds this class by its full name.
Namespace ADODB

    Public Class Stream

        Public Type As Integer          '1: binary
        Private buffer As IO.MemoryStream

        Public Sub Open()
            buffer = New IO.MemoryStream()
        End Sub

        ''' <summary>1 while open, 0 when closed.</summary>
        Public ReadOnly Property State As Integer
            Get
                Return If(buffer Is Nothing, 0, 1)
            End Get
        End Property

        Public Sub Close()
            buffer.Dispose()
            buffer = Nothing
        End Sub

        Public Sub Write(Data As Byte())
            buffer.Write(Data, 0, Data.Length)
        End Sub

        ''' <summary>
        ''' Writes the stream to the file, overwriting one of the same name. The path comes as
        ''' the library builds it for Windows, so "\" is read as a folder separator.
        ''' </summary>
        Public Sub SaveToFile(FileName As String, SaveOptions As Integer)
            IO.File.WriteAllBytes(FileName.Replace("\"c, IO.Path.DirectorySeparatorChar), buffer.ToArray())
        End Sub

    End Class

End Namespace
