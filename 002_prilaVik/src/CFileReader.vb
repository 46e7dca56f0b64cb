Namespace FileReader

    ''' <summary>
    ''' Moves bytes through an open handle, such as the named pipe that CNamedPipeServer sets in
    ''' m_Handle. Read and Write return the number of bytes moved; a Read of 0 means the other end
    ''' sent nothing more.
    ''' </summary>
    Public Class CFileReader

        Public m_Handle As Integer

        Public Function Read(ByVal aBuffer() As Byte, ByVal iCount As Integer) As Integer
            Dim iRead As Integer

            If ReadFile(m_Handle, aBuffer, iCount, iRead, 0) = 0 Then
                iRead = 0
            End If

            Read = iRead
        End Function

        Public Function Write(ByVal aBuffer() As Byte, ByVal iCount As Integer) As Integer
            Dim iWritten As Integer

            If WriteFile(m_Handle, aBuffer, iCount, iWritten, 0) = 0 Then
                iWritten = 0
            End If

            Write = iWritten
        End Function

    End Class

End Namespace
