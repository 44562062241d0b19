Imports System.Data
Imports System.IO
Imports System.IO.Compression
Imports System.Xml
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Text
Imports UCBase

''' <summary>
''' The class holds one connection's transport (plain socket, TLS stream or cloud socket) and turns
''' incoming bytes into packets, text or raw blocks according to m_Type and m_Tag. It reports them
''' through the Overridable OnReceive, OnClose and OnMalformed members. Those members are empty
''' here, so an overriding class decides what happens to the data.
''' </summary>
Public Class TcpSession

    ''' <summary>
    ''' DoReceiveData has cases only for Binary, Text and Packet. With any other value, the received
    ''' data matches no case there and nothing is raised.
    ''' </summary>
    Public Enum ClientSessionType
        Packet
        Text
        Binary
        EncryptedPacket
        SSLPacket
        SSLText
        SSLBinary
        Cloud
    End Enum

    Friend m_Socket As Socket = Nothing
    Friend m_TLS As SslStream = Nothing
    Friend m_CloudSocket As CloudSocket = Nothing

    Friend m_ConnReqId As String = ""
    ''' <summary>
    ''' m_Tag picks the send path in Send: "NONE" drops data, "WSPACKET" and "WSSPACKET" build
    ''' WebSocket frames, and "TLS" and "WSS" write to the TLS stream.
    ''' </summary>
    Friend m_Tag As String = ""

    Friend m_Type As ClientSessionType = ClientSessionType.Packet

    ''' <summary>
    ''' The array has an upper bound of 8192, so it holds 8193 bytes. Socket reads ask for 8192
    ''' bytes and TLS reads ask for the full length.
    ''' </summary>
    Friend m_ByteBlock As Byte() = New Byte(8192) {}
    ''' <summary>
    ''' Holds WebSocket bytes that have not been decoded yet. m_ByteLength counts how many of them
    ''' are valid, and the array can be longer than that.
    ''' </summary>
    Friend m_ByteBuffer As Byte() = New Byte(0) {}
    Friend m_ByteLength As Integer
    ''' <summary>
    ''' Holds encrypted packet bytes across reads. Index 0 is a placeholder: scans start at index 1,
    ''' and a reset leaves a single element, so new bytes are always appended from index 1 on.
    ''' </summary>
    Friend m_EnBuffer As Byte() = New Byte(0) {}

    ''' <summary>
    ''' Text after the last complete XML element. It is prepended to the next read, so an element
    ''' split across reads is joined.
    ''' </summary>
    Friend m_Buffer As String
    Friend m_Sequence As Integer
    Friend m_LastData As Date = Now()

    Public BytesReceived As Integer
    Public Encrypted As Boolean = False

    Public SSL As Boolean = False

    ''' <summary>
    ''' This is the completion callback for BeginReceive. Errors from EndReceive are suppressed, so
    ''' a failed or disconnected receive leaves iBytes at 0 and is handled as a close.
    ''' </summary>
    Friend Sub DoReceive(ByVal ar As IAsyncResult)

        On Error GoTo DoReceive_Error

        If m_Socket Is Nothing Then Exit Sub

        Dim iBytes As Integer

        If m_Socket.Connected Then
            On Error Resume Next
            iBytes = m_Socket.EndReceive(ar)
            On Error GoTo DoReceive_Error
        End If

        ' Zero bytes means the peer closed the connection. OnClose runs before the socket is
        ' released, and afterwards Connected reports False.
        If iBytes = 0 Then
            OnClose()
            m_Socket.Close()
            m_Socket = Nothing
        Else
            DoReceiveData(iBytes)

            On Error Resume Next
            ' The next read is posted only after DoReceiveData has finished with m_ByteBlock, so
            ' incoming data never overwrites a block that is still being parsed.
            m_Socket.BeginReceive(m_ByteBlock, 0, 8192, SocketFlags.None, AddressOf DoReceive, m_Socket)
            On Error GoTo DoReceive_Error

            If m_Socket.Connected = False Then
                OnClose()
                m_Socket.Close(2)
                m_Socket = Nothing
            End If
        End If

DoReceive_Resume:

        On Error GoTo 0
        Exit Sub

DoReceive_Error:

        DealError(Err.Description & "  @  TcpSession.DoReceive")
        Resume Next

    End Sub

    ''' <summary>
    ''' Dispatches one read of iLength bytes from m_ByteBlock. Binary hands the raw block on. Text
    ''' decodes it as code page 1252, or as ISO-8859-1 when that name appears in the first 50
    ''' characters, such as in an XML declaration. Packet either scans encrypted bytes for their
    ''' markers or extracts XML elements.
    ''' </summary>
    Public Sub DoReceiveData(ByVal iLength As Integer)

        On Error GoTo DoReceiveData_Error

        Dim Xml As New XmlDocument

        Dim sDoc As String
        Dim sText As String
        Dim sPacket As String
        Dim iBegin As Integer
        Dim iEnd As Integer
        Dim lPos As Long
        Dim Packet As dbPacket

        With Me

            'increment bytes received...
            .BytesReceived += iLength
            ' The byte counter wraps to zero once it passes 99999999.
            If .BytesReceived > 99999999 Then .BytesReceived = 0

            Select Case m_Type

                Case ClientSessionType.Binary
                    .OnReceive(m_ByteBlock, iLength)

                Case ClientSessionType.Text
                    sText = Encoding.GetEncoding(1252).GetString(m_ByteBlock, 0, iLength)

                    If InStr(Left(sText, 50), "ISO-8859-1", vbTextCompare) > 0 Then
                        sText = System.Text.Encoding.GetEncoding("ISO-8859-1").GetString(m_ByteBlock, 0, iLength)
                    End If

                    .OnReceive(sText)

                Case ClientSessionType.Packet

                    If Encrypted Then

                        ' New bytes are appended after the bytes already held, so a packet split
                        ' over several reads is scanned as one run.
                        lPos = m_EnBuffer.Length
                        ReDim Preserve m_EnBuffer(lPos + iLength - 1)

                        Array.Copy(m_ByteBlock, 0, m_EnBuffer, lPos, iLength)

                        ' The loop variable reuses iLength. The loop stops four bytes before the
                        ' end so that index + 3 stays in range. A run of four 2 bytes marks a
                        ' start and a run of four 3 bytes marks an end, and iBegin keeps the
                        ' latest start found.
                        For iLength = 1 To m_EnBuffer.Length - 4

                            If m_EnBuffer(iLength) = 2 AndAlso m_EnBuffer(iLength + 1) = 2 AndAlso m_EnBuffer(iLength + 2) = 2 AndAlso m_EnBuffer(iLength + 3) = 2 Then
                                iBegin = iLength
                            End If

                            If m_EnBuffer(iLength) = 3 AndAlso m_EnBuffer(iLength + 1) = 3 AndAlso m_EnBuffer(iLength + 2) = 3 AndAlso m_EnBuffer(iLength + 3) = 3 Then
                                iEnd = iLength
                            End If

                            ' Once both a start and an end are known, the bytes from the start
                            ' marker up to the end marker go to DecryptData, which skips the four
                            ' start-marker bytes.
                            If iBegin >= 1 AndAlso iEnd >= 1 Then
                                Packet = UCDatabase.StringToPacket(DecryptData(m_EnBuffer, iBegin, iEnd - iBegin))
                                .OnReceive(Packet)
                                ' If the end marker reaches the last byte, nothing is left over,
                                ' so the buffer goes back to its single placeholder element.
                                If (iEnd + 4) >= m_EnBuffer.Length Then
                                    'clear buffer since we made it to the end
                                    ReDim m_EnBuffer(0)
                                    Exit Sub
                                Else
                                    ' What follows the packet is kept from here, unless another packet starts.
                                    iBegin = iEnd + 4
                                    iEnd = 0
                                End If
                            End If
                        Next
                        ' If no start marker was found, the whole buffer is kept for the next
                        ' read.
                        If iBegin = 0 Then Exit Sub
                        If iBegin = -1 Then
                            'missing begin tags.
                            ReDim m_EnBuffer(0)
                        ElseIf iBegin > 1 Then
                            'missing end tags
                            Array.Copy(m_EnBuffer, iBegin, m_EnBuffer, 1, m_EnBuffer.Length - iBegin)
                            ' The partial packet is moved down to index 1 and the buffer is
                            ' shrunk. For example, with 30 bytes and iBegin = 12, the 18 bytes
                            ' from index 12 on move to indexes 1 to 18, and the new length is 19.
                            ReDim Preserve m_EnBuffer(m_EnBuffer.Length - iBegin)
                        End If

                    Else

                        ' WebSocket redirect now seen as binary for cleaner encoding handling
                        If m_Tag = "WSPACKET" Or m_Tag = "WSSPACKET" Then
                            ' Bytes that arrive through a WebSocket are first unwrapped from their
                            ' frames by DecodeWS. The result is then joined to the text carried
                            ' over from the previous read.
                            sDoc = m_Buffer & DecodeWS(m_ByteBlock, iLength)
                        Else
                            sDoc = m_Buffer & Encoding.UTF8.GetString(m_ByteBlock, 0, iLength)
                        End If

                        ' Each pass takes one complete element from the front. Anything before
                        ' "<Packet" is dropped. For example, "ab<Packet>1</Packet><Pa" yields
                        ' "<Packet>1</Packet>" and leaves "<Pa" behind. On the next pass there is
                        ' no closing tag for that remainder, so the loop exits and "<Pa" waits in
                        ' m_Buffer.
                        Do While Len(sDoc) > 0
                            lPos = sDoc.IndexOf("<Packet", StringComparison.CurrentCultureIgnoreCase)
                            If lPos > -1 Then
                                sDoc = sDoc.Substring(lPos)
                                lPos = sDoc.IndexOf("</Packet>", StringComparison.CurrentCultureIgnoreCase)
                                If lPos = -1 Then
                                    Exit Do
                                End If
                                sPacket = sDoc.Substring(0, CInt(lPos + 9))
                                sDoc = Mid(sDoc, CInt(lPos + 10))
                            Else

                                ' Without a Packet element, an XML declaration up to "?>" is
                                ' dropped. After that, any element is taken up to its own closing
                                ' tag.
                                If InStr(sDoc, "?>") > 0 Then
                                    sDoc = Mid(sDoc, InStr(sDoc & "?>", "?>") + 2)
                                End If

                                ' Appending "x" keeps the test working when sDoc is empty.
                                If Left(sDoc & "x", 1) <> "<" Then
                                    Exit Do
                                End If

                                ' The tag name ends at the first space or ">". For "<Ack
                                ' id='3'>ok</Ack>", it reads "Ack" and the search then looks for
                                ' "</Ack>".
                                sText = Mid(sDoc, 2, InStr(Replace(sDoc, ">", " ") & " ", " ") - 2)

                                lPos = sDoc.IndexOf("</" & sText & ">", StringComparison.CurrentCultureIgnoreCase)
                                If lPos = -1 Then Exit Do

                                sPacket = sDoc.Substring(0, CInt(lPos + Len(sText) + 3))
                                sDoc = Mid(sDoc, CInt(lPos + Len(sText) + 4))

                            End If

                            Xml.PreserveWhitespace = False
                            Xml.LoadXml(sPacket)

                            ' When an element has no root, the rest of the text is kept and the
                            ' element is reported through OnMalformed. Processing of this read
                            ' stops there.
                            If Xml.DocumentElement Is Nothing Then
                                m_Buffer = sDoc
                                .OnMalformed(sPacket)
                                Exit Sub
                            End If

                            Packet = New dbPacket(Xml.DocumentElement)
                            .OnReceive(Packet)

                        Loop

                        m_Buffer = sDoc

                    End If

            End Select

        End With

DoReceiveData_Resume:

        On Error GoTo 0
        Exit Sub

DoReceiveData_Error:

        DealError(Err.Description & "  @  TcpSession.DoReceiveData")
        Resume Next

    End Sub

    ''' <summary>
    ''' Looks only at m_Socket. It reports False after a receive path has released the socket.
    ''' </summary>
    Public ReadOnly Property Connected()
        Get
            If m_Socket Is Nothing Then
                Return False
            Else
                Return (m_Socket.Connected)
            End If
        End Get
    End Property

    ''' <summary>
    ''' When Encrypted is set, the text is compressed and framed by EncryptData and sent through the
    ''' byte-array overload. Otherwise it goes to the routing overload as text.
    ''' </summary>
    Public Sub Send(ByVal sData As String)

        On Error GoTo Send_Error

        If Encrypted Then
            Send(EncryptData(sData))
        Else
            Send(sData, False)
        End If

Send_Resume:

        On Error GoTo 0
        Exit Sub

Send_Error:

        DealError(Err.Description & "  @  TcpSession.Send")
        Resume Next

    End Sub

    ''' <summary>
    ''' Routes by m_Tag in this order: dropped for "NONE", a WebSocket frame over the socket, a
    ''' WebSocket frame over TLS, plain UTF-8 over TLS, then the cloud socket, and finally the raw
    ''' socket.
    ''' </summary>
    Public Sub Send(ByVal sData As String, ByVal bForceBinary As Boolean)

        On Error GoTo Send_Error

        Dim bBytes As Byte()
        Dim iTotal As Integer
        Dim iSendError As Integer

        If m_Tag = "NONE" Then Exit Sub

        ' WebSocket redirect now seen as binary for cleaner encoding handling
        If m_Tag = "WSPACKET" Then
            bForceBinary = True
            bBytes = EncodeWS(sData)
            m_Socket.Send(bBytes)
            Exit Sub
        End If

        If m_Tag = "WSSPACKET" Then
            bForceBinary = True
            bBytes = EncodeWS(sData)
            ' Writes to m_TLS are made under a lock on the stream, so messages sent from different
            ' threads do not interleave their bytes.
            SyncLock m_TLS
                m_TLS.Write(bBytes)
            End SyncLock
            Exit Sub
        End If

        If m_Tag = "TLS" Or m_Tag = "WSS" Then
            bBytes = System.Text.Encoding.UTF8.GetBytes(sData)
            Dim length = bBytes.Length
            Dim meta = New Byte(3) {}
            meta(0) = &H82 ' &HFIN &HOpcode
            meta(1) = Int(length / 65536)
            meta(2) = Int((length Mod 65536) / 256)
            meta(3) = length Mod 256
            ' From here on, an error is recorded in iSendError instead of being logged. A failed
            ' TLS write then closes the stream and raises OnClose.
            On Error GoTo TLSerror
            If m_TLS Is Nothing Then
                iSendError = -1
            Else
                SyncLock m_TLS
                    m_TLS.Write(bBytes, 0, bBytes.Length)
                End SyncLock
            End If
            If iSendError <> 0 Then
                m_TLS.Close()
                m_TLS = Nothing
                OnClose()
            End If
            Exit Sub
        End If

        If Not m_CloudSocket Is Nothing Then
            m_CloudSocket.Send(sData)
            Exit Sub
        End If

        If m_Socket Is Nothing Then Exit Sub

        ' Binary mode sends one byte per character: the character code mod 256. "A" becomes 65,
        ' and ChrW(&H141) also becomes &H41.
        If m_Type = ClientSessionType.Binary Or bForceBinary Then
            ReDim bBytes(Len(sData) - 1)
            For iTotal = 1 To Len(sData)
                bBytes(iTotal - 1) = AscW(Mid(sData, iTotal, 1)) Mod 256
            Next
            m_Socket.Send(bBytes)
        Else

            On Error Resume Next
            bBytes = Encoding.UTF8.GetBytes(sData)
            ' The text goes out as UTF-8 with BeginSend and no callback, and any error is ignored.
            If m_Socket.Connected Then m_Socket.BeginSend(bBytes, 0, bBytes.Length, SocketFlags.None, Nothing, Nothing)

        End If

Send_Resume:

        On Error GoTo 0
        Exit Sub

Send_Error:

        DealError(Err.Description & "  @  TcpSession.Send")
        Resume Next

TLSerror:

        iSendError = Err.Number
        Resume Next

    End Sub

    ''' <summary>
    ''' The text is escaped so that every character is below 160, and then it is framed as a single
    ''' text frame. Because every character then fits in one byte, the length count and the
    ''' conversion mod 256 stay exact.
    ''' </summary>
    Public Function EncodeWS(ByVal sData As String) As Byte()
        ' WS compliant -> https://tools.ietf.org/html/rfc6455#section-5.2
        ' WS SERVER ALWAYS -> "Bit 0 of the First Byte is "FIN". Set to one indicates complete message" &HFIN
        ' WS SERVER ALWAYS -> "Bit 4-7 of the First Byte is "OPCODE" which declares how to decode"
        ' WS SERVER OPTIONAL -> "Bit 0 of the Second Byte is "MASK". Not used/supported" &H0MASK
        ' WS SERVER ALWAYS -> "The rest (Bits 1-7) of Second Byte, length size, declares next, or any extended length"

        On Error GoTo EncodeWS_Error

        Dim iLength As Integer
        Dim iTotal As Integer

        Dim bByte As Byte()

        Dim sUnicode As String
        Dim bUnicode() As Byte
        Dim iPos As Long

        ' For all-ASCII text, the byte count equals the character count. In that case the
        ' replacement loop finds none of the characters from 160 to 255, and the text is left
        ' unchanged.
        If sData.Length = Encoding.UTF8.GetBytes(sData).Length Then
            For i As Integer = 160 To 255
                sData = sData.Replace(ChrW(i), System.Web.HttpUtility.HtmlEncode(ChrW(i)))
            Next
        Else
            bUnicode = Encoding.Unicode.GetBytes(sData)
            sUnicode = ""
            iPos = 0
            Do While iPos < bUnicode.Length
                ' Each UTF-16 code unit below 160 is kept. Any other unit becomes a decimal
                ' reference: "é" becomes "&#233;", and a surrogate pair becomes two references.
                If bUnicode(iPos) < 160 And bUnicode(iPos + 1) = 0 Then
                    'Dont Convert
                    sUnicode &= ChrW(bUnicode(iPos))
                Else
                    sUnicode &= "&#" & AscW(Encoding.Unicode.GetString(New Byte() {bUnicode(iPos), bUnicode(iPos + 1)})).ToString() & ";"
                End If
                iPos += 2
            Loop
            sData = sUnicode
        End If

        With Me

            iLength = Len(sData)

            ' Above 65535 characters, the header is 0x81 and 0x7F followed by eight length bytes
            ' in big-endian order. Only the low four of those bytes are filled in; the high four
            ' are zero.
            If iLength > 65535 Then

                Dim bytesLen As Byte() = BitConverter.GetBytes(CUInt(iLength))
                Array.Reverse(bytesLen)
                sData = ChrW(&H81) + ChrW(&H7F) + New String(ChrW(0), 4) + ChrW(bytesLen(0)) + ChrW(bytesLen(1)) + ChrW(bytesLen(2)) + ChrW(bytesLen(3)) + sData

            ElseIf iLength > 125 Then

                Dim bytesLen As Byte() = BitConverter.GetBytes(CUShort(iLength))
                Array.Reverse(bytesLen)
                ' For 126 to 65535 characters, the header is 0x81, 0x7E and then the length in
                ' big-endian order. For a length of 300 (0x012C), the reversed bytes read back as
                ' 0x2C01, whose low byte 0x01 is taken first. ChrW(300) then contributes 0x2C.
                sData = ChrW(&H81) + ChrW(&H7E) + ChrW(BitConverter.ToInt16(bytesLen, 0)) + ChrW((iLength)) + sData

            Else

                ' &H81 - First Byte is &HFIN &HOpcode - FIN 0x1, Opcode 0x1 - 0x81 - TEXT, 0x82 - BINARY
                ' ChrW((iLength)) - Second Byte is &H0Mask &H1234567
                sData = ChrW(&H81) + ChrW(iLength) + sData

            End If
            ReDim bByte(Len(sData) - 1)
            For iTotal = 1 To Len(sData)
                bByte(iTotal - 1) = AscW(Mid(sData, iTotal, 1)) Mod 256
            Next

        End With

        Return bByte

EncodeWS_Resume:

        On Error GoTo 0
        Exit Function

EncodeWS_Error:

        DealError(Err.Description & "  @  TcpSession.EncodeWS")
        Resume Next

    End Function

    ''' <summary>
    ''' Used by the encrypted path. Nothing is sent unless m_Socket exists and is connected, and
    ''' that holds even when m_Tag is "TLS" and the bytes go to m_TLS.
    ''' </summary>
    Public Sub Send(ByVal Bytes As Byte())

        On Error GoTo Send2_Error

        If m_Socket Is Nothing Then Exit Sub

        If m_Socket.Connected Then
            If m_Tag = "TLS" Then
                SyncLock m_TLS
                    m_TLS.Write(Bytes)
                End SyncLock
            Else
                m_Socket.Send(Bytes)
            End If
        End If

Send2_Resume:

        On Error GoTo 0
        Exit Sub

Send2_Error:

        DealError(Err.Description & "  @  TcpSession.Send2")
        Resume Next

    End Sub

    ''' <summary>
    ''' Appends the new bytes to the pending buffer and then reads one frame header. If the frame is
    ''' not complete yet, it returns "" and keeps the bytes. Otherwise it unmasks the payload to one
    ''' character per byte, removes the frame and calls itself with no new bytes to decode the
    ''' frames that follow.
    ''' </summary>
    Private Function DecodeWS(ByVal encodedData As Byte(), ByVal iLength As Integer) As String
        ' WS compliant -> https://tools.ietf.org/html/rfc6455#section-5.2
        ' WS CLIENT "ALL" frame from browser are always masked, &H1MASK - will handle opCodes as Text or Binary

        On Error GoTo DecodeWS_Error

        Dim byteMask As Byte()
        Dim byteDataRaw As Byte()

        Dim blMask As Boolean
        Dim iLengthData As Integer
        Dim iStart As Integer

        ' MultiPart Packets are not yet supported!

        ReDim Preserve m_ByteBuffer(m_ByteLength + iLength - 1)
        Array.Copy(encodedData, 0, m_ByteBuffer, m_ByteLength, iLength)
        m_ByteLength += iLength

        ' first two bytes are header

        If m_ByteLength <= 1 Then Return ""

        ' Bit 7 of the second byte is the mask flag and the low seven bits are the length. For
        ' example, 0x85 means masked with 5 bytes, giving a key at bytes 2 to 5, a payload at
        ' bytes 6 to 10 and an 11-byte frame.
        iLengthData = m_ByteBuffer(1) And &H7F
        blMask = (m_ByteBuffer(1) And &H80) <> 0

        ' extract the actual length and data

        If iLengthData = 126 Then

            If m_ByteLength < 4 Then Return ""                          ' wait for the extended length
            iLengthData = m_ByteBuffer(2) * 256 + m_ByteBuffer(3)     ' 16 bit extended Payload length
            If iLengthData > (UBound(m_ByteBuffer) - 7) Then Return ""  ' wait for additional data from the client
            ' Every start offset counts a four-byte masking key, so the offsets assume a masked
            ' frame even when blMask is False.
            iStart = 8
            byteMask = Slice(m_ByteBuffer, 4, 4)                ' MaskingKey
            byteDataRaw = Slice(m_ByteBuffer, 8, iLengthData)   ' Payload

        ElseIf iLengthData = 127 Then

            If m_ByteLength < 10 Then Return ""                         ' wait for the extended length
            ' Only the low 32 bits of the 64-bit length are used.
            iLengthData = ((m_ByteBuffer(6) * 256 + m_ByteBuffer(7)) * 256 + m_ByteBuffer(8)) * 256 + m_ByteBuffer(9) ' 63 bit extended Payload length, low 32 bits
            If iLengthData > (UBound(m_ByteBuffer) - 13) Then Return "" ' wait for additional data from the client
            iStart = 14
            byteMask = Slice(m_ByteBuffer, 10, 4)                ' MaskingKey
            byteDataRaw = Slice(m_ByteBuffer, 14, iLengthData)   ' Payload

        Else

            If iLengthData > (UBound(m_ByteBuffer) - 5) Then Return ""  ' wait for additional data from the client
            iStart = 6
            byteMask = Slice(m_ByteBuffer, 2, 4)                ' MaskingKey
            byteDataRaw = Slice(m_ByteBuffer, 6, iLengthData)   ' Payload

        End If

        ' The frame leaves the buffer; the bytes after it begin the next frame, decoded in turn.
        m_ByteLength -= iStart + iLengthData
        Array.Copy(m_ByteBuffer, iStart + iLengthData, m_ByteBuffer, 0, m_ByteLength)

        Dim counter As Integer = 0
        Dim text As New System.Text.StringBuilder()

        If blMask Then
            For counter = 0 To byteDataRaw.Length - 1
                ' Each payload byte is XORed with the key byte at position (counter mod 4).
                text.Append(ChrW(byteDataRaw(counter) Xor byteMask(counter Mod 4)))
            Next
        Else
            For counter = 0 To byteDataRaw.Length - 1
                text.Append(ChrW(byteDataRaw(counter)))
            Next
        End If

        Return text.ToString() & DecodeWS(m_ByteBuffer, 0)

DecodeWS_Resume:

        On Error GoTo 0
        Exit Function

DecodeWS_Error:

        DealError(Err.Description & "  @  TcpSession.DecodeWS")
        Resume Next

    End Function

    ''' <summary>
    ''' Copies Length bytes starting at startPos, and -1 means up to the end. The cap is the whole
    ''' array length, not the bytes remaining after startPos, so callers must make sure startPos +
    ''' Length fits in the array.
    ''' </summary>
    Private Function Slice(ByVal data As Byte(), ByVal startPos As Integer, Optional Length As Integer = -1) As Byte()

        If Length = -1 Then Length = data.Length - startPos

        If Length > data.Length Then Length = data.Length

        Dim buffer As Byte() = New Byte(Length - 1) {}
        For i As Integer = 0 To Length - 1
            buffer(i) = data(startPos + i)
        Next
        Return buffer

    End Function

    ''' <summary>
    ''' Skips the four start-marker bytes and gunzips with a single Read into a 1,000,001-byte
    ''' array. The array is trimmed to the count returned, and the result is decoded as UTF-16
    ''' little-endian.
    ''' </summary>
    Public Function DecryptData(ByVal bSource As Byte(), ByVal iStartIndex As Integer, ByVal iLength As Integer) As String

        On Error GoTo DecryptPacket_Error

        Dim UNI As New System.Text.UnicodeEncoding
        Dim MemoryStream As New IO.MemoryStream(bSource, iStartIndex + 4, iLength - 8)
        Dim GZipStream As New IO.Compression.GZipStream(MemoryStream, CompressionMode.Decompress, False)
        Dim bData(1000000) As Byte
        Dim iRec As Integer
        Dim sData As String

        iRec = GZipStream.Read(bData, 0, bData.Length)
        ReDim Preserve bData(iRec - 1)

        GZipStream.Close()
        MemoryStream.Close()

        sData = UNI.GetString(bData)

        GZipStream.Dispose()
        MemoryStream.Dispose()

        Return sData

DecryptPacket_Resume:

        On Error GoTo 0
        Exit Function

DecryptPacket_Error:

        DealError(Err.Description & "  @  TcpSession.DecryptPacket")
        Resume Next

    End Function

    ''' <summary>
    ''' Compresses the UTF-16 little-endian bytes with gzip and frames them. With L compressed
    ''' bytes, the result is L + 9 bytes: four bytes of 2, the data, one zero byte and four bytes of
    ''' 3. For L = 20, that is 29 bytes.
    ''' </summary>
    Public Function EncryptData(ByVal sSource As String) As Byte()

        On Error GoTo EncryptPacket_Error

        Dim UNI As New System.Text.UnicodeEncoding
        Dim MemoryStream As New IO.MemoryStream
        Dim GZipStream As New IO.Compression.GZipStream(MemoryStream, CompressionMode.Compress, True)
        Dim bData() As Byte
        Dim bEncrypt() As Byte

        bData = UNI.GetBytes(sSource)

        GZipStream.Write(bData, 0, bData.Length)
        ' GZipStream was opened with leaveOpen, so disposing it writes the gzip trailer while
        ' MemoryStream can still be read.
        GZipStream.Dispose()
        MemoryStream.Position = 0
        ReDim bEncrypt(MemoryStream.Length + 8)
        MemoryStream.Read(bEncrypt, 4, MemoryStream.Length)

        bEncrypt(0) = 2
        bEncrypt(1) = 2
        bEncrypt(2) = 2
        bEncrypt(3) = 2
        bEncrypt(bEncrypt.Length - 1) = 3
        bEncrypt(bEncrypt.Length - 2) = 3
        bEncrypt(bEncrypt.Length - 3) = 3
        bEncrypt(bEncrypt.Length - 4) = 3

        MemoryStream.Dispose()

        Return bEncrypt

EncryptPacket_Resume:

        On Error GoTo 0
        Exit Function

EncryptPacket_Error:

        DealError(Err.Description & "  @  TcpSession.EncryptPacket")
        Resume Next

    End Function

    ''' <summary>
    ''' Completion callback for BeginAuthenticateAsServer, with the SslStream as its state. On
    ''' success it starts the read loop into m_ByteBlock; on failure it closes the stream and raises
    ''' OnClose.
    ''' </summary>
    Public Sub DoAuthenticateAsServer(ByVal ar As IAsyncResult)

        On Error GoTo DoAuthenticateAsServer_Error

        Dim TLS As SslStream = ar.AsyncState

        TLS.EndAuthenticateAsServer(ar)

        If TLS.IsAuthenticated = False Then
            TLS.Close()
            OnClose()
            m_TLS = Nothing
        Else
            TLS.BeginRead(m_ByteBlock, 0, m_ByteBlock.Length, AddressOf DoSslDataReceive, TLS)
        End If

DoAuthenticateAsServer_Resume:

        On Error GoTo 0
        Exit Sub

DoAuthenticateAsServer_Error:

        DealError(Err.Description & "  @  TcpSession.DoAuthenticateAsServer")
        Resume Next

    End Sub

    ''' <summary>
    ''' Read loop for TLS sessions. A failed EndRead leaves iBytes at -1, and that is handled like a
    ''' closed connection. The next read is posted only after DoReceiveData has finished with
    ''' m_ByteBlock.
    ''' </summary>
    Public Sub DoSslDataReceive(ByVal ar As IAsyncResult)

        On Error GoTo DoSslDataReceive_Error

        Dim Tls As SslStream = ar.AsyncState

        Dim iBytes As Integer = -1

        On Error Resume Next
        iBytes = Tls.EndRead(ar)
        On Error GoTo DoSslDataReceive_Error

        If iBytes <= 0 Then
            If m_TLS Is Nothing = False Then
                m_TLS.Close()
            End If
            m_TLS = Nothing
            OnClose()
        Else
            DoReceiveData(iBytes)
            Tls.BeginRead(m_ByteBlock, 0, m_ByteBlock.Length, AddressOf DoSslDataReceive, Tls)
        End If

DoSslDataReceive_Resume:

        On Error GoTo 0
        Exit Sub

DoSslDataReceive_Error:

        DealError(Err.Description & "  @  ServerTcpSession.DoSslDataReceive")
        Resume Next

    End Sub

    ''' <summary>
    ''' Empty hooks. The receive callbacks and Send call them from their own threads, and an
    ''' overriding class supplies the behaviour.
    ''' </summary>
    Friend Overridable Sub OnClose()
    End Sub

    Friend Overridable Sub OnMalformed(ByVal sData As String)
    End Sub

    Friend Overridable Sub OnReceive(ByVal Bytes As Byte(), ByVal iLength As Integer)
    End Sub

    Friend Overridable Sub OnReceive(ByVal Packet As dbPacket)
    End Sub

    Friend Overridable Sub OnReceive(ByVal sText As String)
    End Sub

End Class
