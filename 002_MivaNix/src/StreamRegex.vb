Imports System.IO

''' <summary>
''' Tokens are matched one byte at a time as the stream is read. Nothing is read past the byte
''' that completes a match, so the stream is left just after the token.
''' </summary>
Public NotInheritable Class StreamRegex

    Private Sub New()
    End Sub

    ''' <summary>The instance that represents the end of a stream.</summary>
    Public Shared ReadOnly EndOfStream(-1) As Byte

    ''' <summary>Finds the specified token in the stream.
    ''' Returns the token found, an empty array if the end of the stream is reached,
    ''' or null if max bytes is reached. </summary>
    Public Shared Function Match(input As Stream, maxBytes As Integer, ParamArray tokens()() As Byte) As Byte()

        ' Verify inputs
        If input Is Nothing Then Throw New ArgumentNullException("input")
        If Not input.CanRead Then Throw New ArgumentException("The input stream cannot be read", "input")
        ' Each token also needs at least one byte. The first comparison reads element 0 of
        ' every token, so an empty token throws on the first byte.
        If tokens Is Nothing OrElse Array.Exists(tokens, Function(i) i Is Nothing) _
             Then Throw New ArgumentNullException("tokens")

        ' Useful vars
        Dim markedPosition As Integer = Math.Min(maxBytes, 0)
        ' A negative maxBytes leaves markedPosition below zero, where it is never incremented,
        ' so the scan runs until a token or the end of the stream. Zero returns Nothing
        ' without reading. A positive value reads at most that many bytes.
        maxBytes = Math.Max(0, maxBytes)
        ' Holds one partial-match length per token. With no tokens, the loop only reads until
        ' the limit or the end of the stream.
        Dim tokenMatches(tokens.Length - 1) As Integer

        ' Keep looping till someone decides to stop us
        Do While (markedPosition < maxBytes)

            ' Read a byte from the stream
            Dim current As Integer = input.ReadByte()

            ' If we reached the end of the stream return the empty array
            If current < 0 Then
                ' This is returned even if a token was partly matched, and the bytes consumed
                ' so far are not given back.
                Return StreamRegex.EndOfStream
            End If

            ' Increment the position if we haven't already reached a match
            If markedPosition >= 0 Then markedPosition += 1

            ' See if we reached any token matches
            For tokenIndex As Integer = 0 To tokens.Length - 1
                ' If we found the next byte in a token...
                If current = tokens(tokenIndex)(tokenMatches(tokenIndex)) Then
                    ' Increment the match pointer
                    tokenMatches(tokenIndex) += 1
                    ' If we got to the end of the pattern (i.e. a match)
                    If tokenMatches(tokenIndex) = tokens(tokenIndex).Length Then
                        ' Return the token
                        Return tokens(tokenIndex)
                    End If
                Else
                    ' On mismatch, reset. The current byte may itself start the token again.
                    tokenMatches(tokenIndex) = If(current = tokens(tokenIndex)(0), 1, 0)
                End If
            Next

        Loop

        ' Max reached, return null
        Return Nothing

    End Function

    ''' <summary>Finds the specified token and writes data to the output stream.
    ''' Returns either the token found, an empty array if the end of the stream is reached,
    ''' or null if max bytes is reached. </summary>
    Public Shared Function Match(input As Stream, output As Stream,
       maxBytes As Integer, ParamArray tokens()() As Byte) As Byte()

        ' Verify inputs
        If input Is Nothing Then Throw New ArgumentNullException("input")
        If Not input.CanRead Then Throw New ArgumentException("The input stream cannot be read", "input")
        If output Is Nothing Then Throw New ArgumentNullException("output")
        If Not output.CanWrite Then Throw New ArgumentException("The output stream cannot be written", "output")
        If tokens Is Nothing OrElse Array.Exists(tokens, Function(i) i Is Nothing) _
             Then Throw New ArgumentNullException("tokens")

        ' Useful vars
        Dim markedPosition As Integer = Math.Min(maxBytes, 0)
        ' The limit rules are the same as in the other overload: negative means unbounded,
        ' zero reads nothing.
        maxBytes = Math.Max(0, maxBytes)
        Dim tokenMatches(tokens.Length - 1) As Integer

        ' Keep looping till someone decides to stop us
        Do While (markedPosition < maxBytes)

            ' Read a byte from the stream
            Dim current As Integer = input.ReadByte()

            ' If we reached the end of the stream return the empty array
            If current < 0 Then
                ' Bytes held back as a partial match are written to output, whether the scan
                ' stops at the end of the stream or at the limit.
                WriteHeldBytes(output, tokens, tokenMatches)
                Return StreamRegex.EndOfStream
            End If

            ' Set to false if we either find or possibly find a token
            Dim canWriteCurrent As Boolean = True

            ' Increment the position if we haven't already reached a match
            If markedPosition >= 0 Then markedPosition += 1

            ' See if we reached any token matches
            For tokenIndex As Integer = 0 To tokens.Length - 1
                ' If we found the next byte in a token...
                If current = tokens(tokenIndex)(tokenMatches(tokenIndex)) Then
                    ' Increment the match pointer
                    tokenMatches(tokenIndex) += 1
                    ' If we got to the end of the pattern (i.e. a match)
                    If tokenMatches(tokenIndex) = tokens(tokenIndex).Length Then
                        ' Return the token
                        Return tokens(tokenIndex)
                    End If
                    ' We found a token starting to match 
                    ' so buffer (delay writing the current value) 
                    canWriteCurrent = False
                Else
                    ' The token match failed; Flush the buffer.
                    Dim numBytesToFlush As Integer = 0
                    ' Find the longest partial match among the other tokens. Those most recent
                    ' bytes stay held because another token may still complete on them.
                    For i As Integer = 0 To tokenIndex - 1
                        If tokenMatches(i) > numBytesToFlush Then numBytesToFlush = tokenMatches(i)
                    Next
                    For i As Integer = tokenIndex + 1 To tokens.Length - 1
                        If tokenMatches(i) > numBytesToFlush Then numBytesToFlush = tokenMatches(i)
                    Next
                    ' Example with tokens "xyz" and "xq" and input "xyw". At x, both tokens
                    ' hold 1 byte. At y, "xq" fails but "xyz" still holds 2, so nothing is
                    ' written. At w, "xyz" fails with nothing else live, so "xy" is written
                    ' here and w is written below, keeping stream order.
                    If numBytesToFlush < tokenMatches(tokenIndex) Then
                        output.Write(tokens(tokenIndex), 0, tokenMatches(tokenIndex) - numBytesToFlush)
                    End If
                    ' And reset the token match counter. If the current byte starts the token
                    ' again, it is held like any other partial match.
                    tokenMatches(tokenIndex) = If(current = tokens(tokenIndex)(0), 1, 0)
                    If tokenMatches(tokenIndex) > 0 Then canWriteCurrent = False
                End If
            Next

            ' Write the current byte if we're clear to do so
            If canWriteCurrent Then
                ' Reached only when no token advanced on this byte. A byte that completes a
                ' token is never written.
                output.WriteByte(CType(current, Byte))
            End If

        Loop

        ' Max reached, return null
        WriteHeldBytes(output, tokens, tokenMatches)
        Return Nothing

    End Function

    ''' <summary>Writes the longest partial match, which holds every byte not yet written.</summary>
    Private Shared Sub WriteHeldBytes(output As Stream, tokens()() As Byte, tokenMatches() As Integer)
        Dim longest As Integer = -1
        For i As Integer = 0 To tokens.Length - 1
            If tokenMatches(i) > 0 AndAlso (longest < 0 OrElse tokenMatches(i) > tokenMatches(longest)) Then longest = i
        Next
        If longest >= 0 Then output.Write(tokens(longest), 0, tokenMatches(longest))
    End Sub

End Class
