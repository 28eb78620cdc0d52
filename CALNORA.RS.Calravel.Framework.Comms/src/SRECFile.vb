' Reads an S-record file from disk in one of two forms: as byte lists per line, or as raw text
' lines. Both shared functions open the file themselves. On any failure they log it with the file
' name and return Nothing rather than a partial list, so callers must check for Nothing.
Imports CALNORA.RS.Calravel.Framework.Utilities

Public Class SRECFile
   ''' <summary>
   ''' Each inner list holds one line. The first two characters are kept as their character codes,
   ''' and the rest is read as hex pairs, so "S1130000" gives 0x53, 0x31, 0x13, 0x00, 0x00.
   ''' </summary>
   Public Shared Function ParseBinaryData(ByVal strSRECFnm As String) As List(Of List(Of Byte))
        Dim olDataList As List(Of List(Of Byte)) = New List(Of List(Of Byte))

        Try

         Using fs As New IO.FileStream(strSRECFnm, IO.FileMode.Open, IO.FileAccess.Read)
            Using br As New IO.BinaryReader(fs)
               Do
                  Dim chDataByte As Char = br.ReadChar
                  Dim ochDataLine As List(Of Byte) = New List(Of Byte)
                  Dim bEOL As Boolean = False

                  olDataList.Add(ochDataLine)

                  Do Until bEOL

                     ' A line ends only on CR followed by LF. Any other line break reaches the hex
                     ' conversion, which throws and turns the whole result into Nothing.
                     If (chDataByte = ControlChars.Cr) AndAlso (br.PeekChar = 10) Then
                        bEOL = True
                     ElseIf ochDataLine.Count < 2 Then
                        ochDataLine.Add(CByte(AscW(chDataByte)))
                     Else
                        Dim strDataByte As String = String.Empty

                        strDataByte &= chDataByte
                        strDataByte &= br.ReadChar

                        ochDataLine.Add(Convert.ToByte(strDataByte, 16))

                     End If

                     ' After a CR this read consumes the LF. End of file here, or at the outer
                     ' read, throws EndOfStreamException, which ends parsing and keeps the lines
                     ' read so far.
                     chDataByte = br.ReadChar

                  Loop

               Loop

            End Using

         End Using

      Catch oEndOfStreamEx As IO.EndOfStreamException
         'End of stream stops the loop

      Catch oEx As Exception
         Log.Instance.Err(oEx, "SRECFile: Failed to parse SREC file {0}", strSRECFnm)
         olDataList = Nothing

      End Try

      Return olDataList

   End Function

   Public Shared Function ParseASCIIData(ByVal strSRECFnm As String) As List(Of String)
      Dim olDataList As List(Of String) = New List(Of String)

      Try

         Using oReader As New IO.StreamReader(strSRECFnm)

            ' Each line is stored without its line break and without any hex decoding.
            While Not oReader.EndOfStream
               olDataList.Add(oReader.ReadLine)
            End While

         End Using

      Catch oEx As Exception
         Log.Instance.Err(oEx, "SRECFile: Failed to parse SREC file {0}", strSRECFnm)
         olDataList = Nothing

      End Try

      Return olDataList

   End Function

End Class
