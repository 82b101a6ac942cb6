Namespace Utility
  ''' <summary>
  ''' Both hashes return upper-case hex, as ReadFile upper-cases the listed checksums, and an empty
  ''' string when the file cannot be read.
  ''' </summary>
  Friend Class Hashing
#Region "Classes"

    ''' <summary>
    ''' The CRC-32 of SFV lists: reflected polynomial EDB88320, start value and final XOR FFFFFFFF,
    ''' given as 8 hex digits. The table is built once per instance.
    ''' </summary>
    Friend Class crc32
      Private ReadOnly _Table(255) As UInteger

      Public Sub New()
        For index As UInteger = 0 To 255
          Dim value As UInteger = index
          For bit As Integer = 1 To 8
            value = If((value And 1UI) = 1UI, (value >> 1) Xor &HEDB88320UI, value >> 1)
          Next
          _Table(index) = value
        Next
      End Sub

      Friend Function CRC(ByVal fileName As String) As String
        Dim value As UInteger = &HFFFFFFFFUI
        Dim buffer(65535) As Byte

        Try
          Using stream As New IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Dim count As Integer = stream.Read(buffer, 0, buffer.Length)
            Do While count > 0
              For index As Integer = 0 To count - 1
                value = _Table((value Xor buffer(index)) And &HFFUI) Xor (value >> 8)
              Next
              count = stream.Read(buffer, 0, buffer.Length)
            Loop
          End Using
        Catch ex As Exception
          Return String.Empty
        End Try

        Return (value Xor &HFFFFFFFFUI).ToString("X8")
      End Function
    End Class

#End Region
#Region "Methods"

    Friend Shared Function MD5Hash(ByVal fileName As String) As String
      Try
        Using hasher As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create(), stream As IO.FileStream = IO.File.OpenRead(fileName)
          Return BitConverter.ToString(hasher.ComputeHash(stream)).Replace("-", String.Empty)
        End Using
      Catch ex As Exception
        Return String.Empty
      End Try
    End Function

#End Region
  End Class
End Namespace
