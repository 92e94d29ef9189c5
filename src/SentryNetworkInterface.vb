Option Strict On
Option Explicit On
Option Infer Off

' encapsulates the operation of various UDP and TCP communications to/from Sentry
Public Class SentryNetworkInterface

    Private Class SentryTCPProgrammingLink

        Private Const portNum As Integer = 732 ' tcp listening port for programming backdoor
        Private myClient As Sockets.TcpClient
        ''' <summary>
        ''' VB array bounds are upper indices, so this buffer holds 1025 bytes (0..1024).
        ''' </summary>
        Private rxbuffer(1024) As Byte
        Private txbuffer(1024) As Byte
        Private ns As Sockets.NetworkStream
        Public BytesRead As Integer ' total number of file bytes sent

        Private Sub ReadEcho() ' in programming mode Sentry is echoing every character that we send 
            If ns.DataAvailable Then ' so we need to read them back out of the buffer otherwise program will fail
                ' This reads only what has already arrived, at most 1025 bytes, so echoes can lag
                ' and are collected on later lines or in Disconnect.
                BytesRead += ns.Read(rxbuffer, offset:=0, size:=rxbuffer.Length) ' bytesread just to get some information re the programming progress
            End If
        End Sub
        Public Function ConnectTo(ByVal thetargetIP As String) As Boolean ' open the TCP port
            ' This resets progress so ProgramPercentCompleted starts at 0 for each upload.
            BytesRead = 0
            Try
                myClient = New Sockets.TcpClient(thetargetIP, portNum)
                If myClient.Connected Then ' got something here
                    Threading.Thread.Sleep(500) ' just let socket io stream settle
                    ns = myClient.GetStream() ' get the stream for this client
                    ns.ReadTimeout = 500
                    ns.WriteTimeout = 1000 ' this is to try and get past the "cannot write to the sentry" messagebox at ns.write
                    ' If no welcome arrives within ReadTimeout, Read throws and the connection is
                    ' closed and reported as failed. The welcome bytes are not counted in BytesRead.
                    ns.Read(rxbuffer, offset:=0, size:=rxbuffer.Length) ' there is an expected welcome myessage from the bootloader
                    ConnectTo = True
                End If
            Catch ex As Exception
                If myClient IsNot Nothing Then myClient.Close() ' a connection may be open
                MsgBox(ex.ToString)
                Return False
            End Try
        End Function
        Public Sub SendLine(ByVal thedata As String) ' we have a line of text to send to the bootloader
            txbuffer = StringBytes(thedata) ' the caller includes the crlf termination
            If Not ns.CanWrite Then MsgBox("cannot write to the sentry")
            Try
                ns.Write(txbuffer, 0, txbuffer.Length) ' send this to th ebootloader
            Catch
                myClient.Close() ' a line that cannot be written ends the upload with this error
                Throw
            End Try
            Try
                ReadEcho() ' Sentry echoes back all bytes sent
            Catch
            End Try ' Sentry doesn't process the line until we read back the crlf termination
        End Sub
        Public Sub Disconnect() ' close socket and iostream
            Threading.Thread.Sleep(500)
            ' This keeps reading until no echo arrives for 500 ms, so the last echoes still count
            ' toward progress.
            While ns.DataAvailable ' drain the socket buffer before closing the link
                ReadEcho() ' Sentry echoes back everything that goes in so drain this so that we can disconnect properly
                Threading.Thread.Sleep(500)
            End While
            myClient.Client.Disconnect(reuseSocket:=False) ' not sure if this is necesary
            myClient.Close() ' socket closure works
        End Sub
    End Class


    ' Host - Sentry UDP communications channel
    Private Class SentryUDPCommsLink ' listens for UDP wires from a ip that we direct a datagram to
        ' higher level class will respond to the received datagram which is then availab
        Public RXcount As Integer ' total numbers of bytes RXed by this link since last cleared by higher level app
        Private WithEvents BackgroundListener As New System.ComponentModel.BackgroundWorker
        Private listener As Net.Sockets.UdpClient
        Private LastMessage As Byte()
        Private LastVerifiedResponse As Byte()
        Private TimeoutTimer As New Timers.Timer
        Private ResponseTimeoutElapsed As Boolean
        Private ResponseReceived As Boolean
        Private TargetEP As Net.IPEndPoint

        Public Sub New()
            listener = New Net.Sockets.UdpClient(New Net.IPEndPoint(Net.IPAddress.Any, 736)) ' listens on port 736
            BackgroundListener.RunWorkerAsync() ' constant background listener
            AddHandler TimeoutTimer.Elapsed, AddressOf TimeoutTimer_Elapsed
            TimeoutTimer.AutoReset = False ' single shot mode
        End Sub

        Private Sub BackgroundListener_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundListener.DoWork
            Dim myIpEndPoint As Net.IPEndPoint = Nothing
            While True ' we need to read the UDP port constantly, and filter out thsoe replies that we want

                Try
                    LastMessage = listener.Receive(remoteEP:=myIpEndPoint)

                Catch ex As Exception
                    myIpEndPoint = Nothing ' nothing was received, so nothing is matched below
                End Try

                ' Only the source address is matched, not the port, so any datagram from the
                ' target IP completes the current BlockIO. There is no target before the first one.
                If myIpEndPoint IsNot Nothing AndAlso TargetEP IsNot Nothing AndAlso myIpEndPoint.Address.Equals(TargetEP.Address) Then ' this is the one we're waiting for
                    LastVerifiedResponse = LastMessage
                    RXcount += LastVerifiedResponse.GetLength(dimension:=0)
                    ResponseReceived = True
                End If


            End While
        End Sub

        Private Sub BackgroundListener_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundListener.RunWorkerCompleted
            MsgBox("error : Communications listening socket was terminated")
        End Sub

        Public Function BlockIO(ByVal thetargetIP As String, ByVal TheDatagram As Byte(), ByVal WaitMilliseconds As Integer) As Byte()
            TargetEP = New Net.IPEndPoint(Net.IPAddress.Parse(thetargetIP), 734) ' target ip and port for this transaction
            ResponseReceived = False
            ResponseTimeoutElapsed = False
            Try ' send the datagram to the target IP,
                listener.Client.SendTo(TheDatagram, TargetEP)
            Catch ' NIC may not be configured, so just ignore a failure here
            End Try ' this is required to put the target into ComSpecific state before a unicast command is sent
            TimeoutTimer.Interval = WaitMilliseconds
            TimeoutTimer.Start()
            ' This thread spins until the background listener or the single-shot timer sets a
            ' flag. The caller is blocked for up to WaitMilliseconds.
            While Not (ResponseTimeoutElapsed Or ResponseReceived) ' wait here until we get something
                Threading.Thread.Sleep(0)
            End While
            TimeoutTimer.Stop()
            If ResponseReceived Then ' return the received datagram if we got one
                ' This is the latest datagram from the target address, even if several arrived.
                Return LastVerifiedResponse ' we got a datagram back in the set period of time
            ElseIf ResponseTimeoutElapsed Then ' timeout reached
                Return Nothing ' didn't get anything
            End If
            Return Nothing ' didn't get anything
        End Function

        Private Sub TimeoutTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) ' the listening window is closed
            ResponseTimeoutElapsed = True
            TimeoutTimer.Stop()
        End Sub

    End Class ' end of Sentry UDP unicast communication channel definition

    ' Host - Sentry UDP Broadcast communication channel
    Private Class SentryUDPBroadcastLink ' our Sentry UDP broadcast link to the total sentry community
        Private WithEvents BackgroundListener As New System.ComponentModel.BackgroundWorker
        Private Const targetPort As Integer = 733 ' for Sentry live sentry list request datagrams
        Private TimeoutTimer As New Timers.Timer
        Private ResponseTimeoutElapsed As Boolean
        Private replies As New ArrayList
        Private listener As Net.Sockets.UdpClient
        Private TargetEP As Net.IPEndPoint

        Public Sub New()
            listener = New Net.Sockets.UdpClient(New Net.IPEndPoint(Net.IPAddress.Any, 735)) ' * listens on port 735
            TargetEP = New Net.IPEndPoint(Net.IPAddress.Parse(My.Settings.BroadcastAddress), targetPort) ' we send broadcast datagrams to this ip and port
            listener.EnableBroadcast = True ' NIC MUST BE ENABLED FOR BROADCAST ELSE WILL GET AN ACCESS VIOLATION AT SEND
            BackgroundListener.RunWorkerAsync() ' constant background listener
            AddHandler TimeoutTimer.Elapsed, AddressOf TimeoutTimer_Elapsed
            TimeoutTimer.AutoReset = False ' single shot mode
        End Sub

        Private Sub BackgroundListener_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundListener.DoWork
            Dim theRXBuffer() As Byte
            Dim theIPaddress As String

            Dim myIpEndPoint As Net.IPEndPoint = Nothing
            Try
                ' Any receive exception ends the loop and closes the socket. Broadcast replies are
                ' not collected after that.
                While True ' we need to read the UDP port constantly, and filter out thsoe replies that we want
                    theRXBuffer = listener.Receive(remoteEP:=myIpEndPoint)
                    theIPaddress = myIpEndPoint.Address.ToString
                    ' The background thread adds to replies while Broadcast waits on the caller's
                    ' thread.
                    replies.Add(New EthernetReply(theIPaddress, datagram:=BytesString(theRXBuffer)))
                End While
            Catch
            End Try
            listener.Close()
        End Sub

        Private Sub BackgroundListener_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundListener.RunWorkerCompleted
            MsgBox("error : Broadcast listening socket was terminated")
        End Sub

        Public Function Broadcast(ByVal TheDatagram As Byte(), ByVal WaitMilliseconds As Integer) As ArrayList
            replies.Clear() ' reset this for this sample period
            ResponseTimeoutElapsed = False
            ' Every call waits the full WaitMilliseconds, because replies from any number of units
            ' are collected until the timer fires.
            listener.Client.SendTo(TheDatagram, TargetEP) ' broadcast endpoint added
            TimeoutTimer.Interval = WaitMilliseconds
            TimeoutTimer.Start()
            While Not ResponseTimeoutElapsed ' wait here until we get something
                Threading.Thread.Sleep(0)
            End While
            TimeoutTimer.Stop()
            ' default behaviour is to return the list in IP address numerical order
            replies.Sort(EthernetReply.sortByIPAscending())
            ' This is the link's own list, which the next Broadcast clears, so callers must copy
            ' what they need before broadcasting again.
            Return replies
        End Function

        Private Sub TimeoutTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) ' the listening window is closed
            ResponseTimeoutElapsed = True
            TimeoutTimer.Stop()
        End Sub

    End Class ' end of UDP broadcast infrastructure

    ' Host - Sentry UDP link flavour for sentry presence detection
    Public Class EthernetReply
        Private mySourceIP As String
        Private myDatagram As String

        Public Shared Function sortByIPAscending() As IComparer
            Return New sortByIPAscendingHelper()
        End Function

        Private Class sortByIPAscendingHelper : Implements IComparer
            Public Function Compare(a As Object, b As Object) As Integer Implements IComparer.Compare
                Dim c As EthernetReply = CType(a, EthernetReply)
                Dim d As EthernetReply = CType(b, EthernetReply)
                ' The four parts of an IPv4 address compare as numbers in a Version.
                If (New Version(c.mySourceIP) < New Version(d.mySourceIP)) Then Return -1
                If (New Version(c.mySourceIP) > New Version(d.mySourceIP)) Then Return 1
                Return 0
            End Function
        End Class

        Public Sub New(ByVal IPAddressStr As String, ByVal datagram As String)
            mySourceIP = IPAddressStr
            myDatagram = datagram
        End Sub
        Public ReadOnly Property SourceIP As String
            Get
                Return mySourceIP
            End Get
        End Property
        Public ReadOnly Property Datagram As String
            Get
                Return myDatagram
            End Get
        End Property
    End Class


    ' Host - Sentry UDP link flavour for sentry presence detection
    Public Class SentryIdent
        ' encapsulates the sentry ident information
        Private mySID As String
        Private myIPaddress As String
        Private myEmbeddedName As String

        Public Shared Function sortBySIDAscending() As IComparer
            Return New sortBySIDAscendingHelper()
        End Function

        Private Class sortBySIDAscendingHelper : Implements IComparer
            Public Function Compare(a As Object, b As Object) As Integer Implements IComparer.Compare
                Dim c As SentryIdent = CType(a, SentryIdent)
                Dim d As SentryIdent = CType(b, SentryIdent)
                ' SIDs from TagIDAt are all 16 hex digits, so ordinal string order equals numeric
                ' order.
                If (c.mySID < d.mySID) Then Return -1
                If (c.mySID > d.mySID) Then Return 1
                Return 0
            End Function
        End Class

        Public Sub New(ByVal IPAddressStr As String, ByVal SIDstr As String, ByVal NameStr As String)
            myIPaddress = IPAddressStr
            mySID = SIDstr
            myEmbeddedName = NameStr
        End Sub

        Public ReadOnly Property IPaddressString As String
            Get
                Return myIPaddress
            End Get
        End Property
        Public ReadOnly Property SID As String
            Get
                Return mySID
            End Get
        End Property

    
        Public Property EmbeddedName As String ' string must be in ASCII for Sentry
            Get
                Return myEmbeddedName
            End Get
            Set(value As String)
                ' This changes only the local copy. WriteEmbeddedName is what sends a name to the
                ' unit.
                myEmbeddedName = value
            End Set
        End Property

    End Class ' end of Sentry live list

    Public Class RemoteADM ' encapsulates Sentry remote ADM interface 
        Private myIPaddress As String
        Private myADMTag As String
        Private myMasterID As String
        Private myADMResult As Byte

        Public Sub New(ByVal IPAddress As String, ByVal ADMTag As String, ByVal MasterID As String, ByVal ADMResult As Byte)
            myIPaddress = IPAddress
            myADMTag = ADMTag
            myMasterID = MasterID
            myADMResult = ADMResult
        End Sub
        Public ReadOnly Property IPaddress As String
            Get
                Return myIPaddress
            End Get
        End Property
        Public ReadOnly Property ADMTag As String
            Get
                Return myADMTag
            End Get
        End Property
        Public ReadOnly Property MasterID As String
            Get
                Return myMasterID
            End Get
        End Property
        Public ReadOnly Property ADMResult As Byte
            Get
                Return myADMResult
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' Str gives a leading space for a non-negative value, so a result of 5 appears as
            ' " 5".
            Return myIPaddress & " - " & myADMTag & " - " & myMasterID & " - " & Str(myADMResult)
        End Function

    End Class ' encapsulates Sentry remote ADM interface 

#Region "local and static variables, objects and properties functions"

    ''' <summary>
    ''' These links are shared by all instances, so each fixed port is bound once per process.
    ''' </summary>
    Private Shared BroadcastLink As New SentryUDPBroadcastLink()
    Private Shared CommsLink As New SentryUDPCommsLink()
    Private Shared ProgrammingLink As New SentryTCPProgrammingLink() ' responds to firmware programming port 732
    Public LiveSentryArrayList As New ArrayList ' holds the description of all parties that repond in the comms range
    ''' <summary>
    ''' Until this is set, unicast commands go to the local machine.
    ''' </summary>
    Private CurrentSentryIPAddress As String = "127.0.0.1"
    Private abytes() As Byte
    Private CommsResponseTimeout_mS As Integer = 1000
    Private BroadcastResponseTimeout_mS As Integer = 200
    Private SentryResponded As Boolean
    Private RemoteADMList As New ArrayList
    Private sentrybuffer(1024) As Byte ' used for RAM i/o transfer
    Private sentbytes As Long ' used to track percent complete in file uploads
    Private filesize As Long ' total file size

    Public ReadOnly Property SentryReplied As Boolean
        Get
            Return SentryResponded
        End Get
    End Property

    Public Property CurrentSentryIP As String
        Get
            Return CurrentSentryIPAddress
        End Get
        Set(value As String)
            CurrentSentryIPAddress = value
        End Set
    End Property

    ' Convert a block of bytes to a string, no conversion done
    Private Shared Function BytesString(ByVal mybytes() As Byte) As String
        Dim msg As String = ""
        For n As Integer = 0 To mybytes.Length - 1
            msg &= Chr(mybytes(n))
        Next
        Return msg
    End Function

    ''' <summary>
    ''' index is a Byte, so only the first 256 positions can be addressed. An index past the end
    ''' returns "".
    ''' </summary>
    Private Shared Function StrzAt(ByRef thebuffer() As Byte, ByVal index As Byte) As String ' obtain string from specified index until null terminator
        Dim mychar As Char
        Dim n As Integer = index
        Dim msg As String = ""
        If n < thebuffer.Length Then ' there's something there
            mychar = Chr(thebuffer(n)) ' get it
            ' The loop stops at the first zero byte or at the end of the buffer, so a name without
            ' a terminator is still read.
            While (mychar <> Chr(0)) And (n < (thebuffer.Length)) ' coninues while not null terminator
                msg &= mychar
                n += 1
                If n < thebuffer.Length Then mychar = Chr(thebuffer(n))
            End While
        End If
        Return msg
    End Function

    Private Shared Function Strz(ByVal instring As String) As String ' null terminate a string by truncating at first zero
        Dim result As String = ""
        Dim c As Char
        For n As Integer = 0 To instring.Length - 1
            c = instring(n)
            If c = Chr(0) Then Exit For
            result &= c
        Next
        Return result
    End Function

    Private Shared Function StringBytes(ByRef mystring As String) As Byte() ' convert a string to a block of bytes, no conversion
        ' An empty string gives an empty array. A character whose Asc code exceeds 255 makes CByte
        ' throw OverflowException.
        Dim msglen As Integer = (mystring.Length) ' max 1024 for sentry
        Dim thesendbuffer(msglen - 1) As Byte
        For n As Integer = 1 To msglen
            thesendbuffer(n - 1) = CByte(Asc(Mid(mystring, n, 1))) ' get the next byte to be sent
        Next
        Return thesendbuffer
    End Function
    ' extract the 8 bytes of sentry ID at the specified location in the ByteArray
    Private Shared Function TagIDAt(ByRef thebuffer() As Byte, ByVal index As Byte) As String
        Dim TheTAG As Byte()
        Dim idstringbuilder As String
        ' These marker strings come back in place of a tag, so they are compared and stored like
        ' any tag ID.
        If thebuffer Is Nothing Then Return "No Data" ' there is no buffer
        If (thebuffer.Length - index) < 8 Then Return "Bad Data"
        ReDim TheTAG(7)
        For n As Integer = 0 To 7
            TheTAG(n) = thebuffer(index + n)
        Next
        idstringbuilder = Nothing
        ' Bytes are printed last first, so 01 02 03 04 05 06 07 08 gives "0807060504030201", with
        ' two hex digits per byte.
        For i As Integer = 7 To 0 Step -1
            If TheTAG(i) <= 15 Then idstringbuilder &= "0"
            idstringbuilder &= Hex(TheTAG(i))
        Next
        Return idstringbuilder
    End Function

    Private Shared Function TagBytes(TagString As String) As Byte() ' extract the byte array defined by the string
        Dim mybytestring As String
        Dim bytes(7) As Byte
        For n As Integer = 0 To 7
            ' The first two hex digits go into bytes(7), which reverses TagIDAt. The string needs
            ' at least 16 characters or Substring throws.
            mybytestring = "&H" & TagString.Substring(n * 2, 2) & "S"
            bytes(7 - n) = CByte(Val(mybytestring))
        Next
        Return bytes
    End Function

    Private Shared Function Bytes2Int32(ByRef buffer() As Byte, ByRef offset As Byte) As Integer ' converts 4 bytes to a 32 bit int
        Dim theint32 As Int32
        ' The bytes are little-endian, and masking bit 7 of the top byte keeps the result in
        ' 0..2147483647. 01 00 00 80 gives 1.
        theint32 = buffer(offset + 3) And &H7F
        theint32 = theint32 * 256 + buffer(offset + 2)
        theint32 = theint32 * 256 + buffer(offset + 1)
        theint32 = theint32 * 256 + buffer(offset)
        Return theint32
    End Function

#End Region

    Public Function BuildSentryLiveList() As Integer
        ' constructs an ArrayList of live sentries
        LiveSentryArrayList.Clear() ' no current entries
        Dim SentryList As ArrayList = BroadcastLink.Broadcast(System.Text.Encoding.ASCII.GetBytes("ID"), BroadcastResponseTimeout_mS) ' wait n ms for a sentry reply, return an arraylist of all replies
        Dim thebytes() As Byte
        Dim theID As String
        Dim theEthernetReply As EthernetReply
        Dim thename As String
        Dim theSentryProduct As SentryIdent
        For n As Integer = 0 To SentryList.Count - 1 ' add new ones to the arraylist
            theEthernetReply = CType(SentryList(n), EthernetReply)
            thebytes = StringBytes(theEthernetReply.Datagram)
            ' Bytes 0..7 hold the SID and a zero-terminated name starts at byte 8. A reply under 8
            ' bytes gets "Bad Data" as its SID.
            theID = TagIDAt(thebytes, &H0)
            thename = StrzAt(thebytes, &H8)
            theSentryProduct = New SentryIdent(theEthernetReply.SourceIP, theID, thename) ' accumulate the list
            LiveSentryArrayList.Add(theSentryProduct) ' add the list item
        Next
        ' This equals the number of entries added, one for every reply.
        Return SentryList.Count
    End Function

    Public Sub Read_SentryRAM(ByRef RAMaddress As Short, ByRef NumBytes As Short, ByRef DataToRead() As Byte)

        ' The datagram is command, 0, address, then NumBytes zero bytes. NumBytes 4 gives 7 bytes.
        Dim CommandBytes(NumBytes + 2) As Byte ' allow for the command tag itself
        CommandBytes(0) = &HF0 ' read command
        CommandBytes(1) = &H0
        ' RAMaddress must be 0..255 or CByte throws OverflowException.
        CommandBytes(2) = CByte(RAMaddress)
        ' DataToRead is replaced by the whole reply datagram, so its length follows the reply and
        ' not NumBytes.
        DataToRead = CommsLink.BlockIO(CurrentSentryIPAddress, CommandBytes, CommsResponseTimeout_mS)

        If DataToRead Is Nothing Then
            ' With no reply the caller gets NumBytes zero bytes, so results decoded from it read
            ' as zero tags or zero counts.
            ReDim DataToRead(0 To NumBytes - 1)
            SentryResponded = False ' we didn't get a reply
        Else ' everything was OK, we got a response
            SentryResponded = True
        End If
    End Sub

    Public Sub Write_SentryRAM(ByRef RAMaddress As Short, ByRef NumBytes As Short, ByRef DataToWrite() As Byte)
        ' we have a Byte array that begins with the CommandByte
        Dim CommandBytes(NumBytes + 2) As Byte ' allow for the command tag itself
        CommandBytes(0) = &HF ' write command
        CommandBytes(1) = &H0
        CommandBytes(2) = CByte(RAMaddress)
        ' DataToWrite must hold at least NumBytes bytes or ConstrainedCopy throws.
        System.Array.ConstrainedCopy(DataToWrite, 0, CommandBytes, 3, NumBytes) ' copy our data into this command record
        CommsLink.BlockIO(CurrentSentryIPAddress, CommandBytes, CommsResponseTimeout_mS) ' execute the command and ignore response
    End Sub ' copy an array of bytes into the current Sentry RAM, don't care about outcome

    Public Function ReadSentryIdentAtIP(ByVal theIPaddress As String) As SentryIdent
        Dim replybytes() As Byte = CommsLink.BlockIO(theIPaddress, StringBytes("GETSIDS:"), CommsResponseTimeout_mS)
        If replybytes Is Nothing Then
            SentryResponded = False ' didn't get a response
            Return Nothing
        Else
            SentryResponded = True ' we got a response so we know that a sentry was there, now we need to know if it was valid
            ' At least 8 bytes are needed for the SID. A shorter reply returns Nothing with
            ' SentryResponded still True, so callers must check both.
            If replybytes.Length > 7 Then ' format is SIDstring[0] then ASCII message text to null terminator
                Return New SentryIdent(theIPaddress, TagIDAt(replybytes, &H0), StrzAt(replybytes, &H8))
            End If
            Return Nothing ' should never come here
        End If
    End Function

    Public Sub WriteEmbeddedName(ByRef newname As String)
        ' The reply is not checked and SentryResponded is left unchanged.
        CommsLink.BlockIO(CurrentSentryIPAddress, StringBytes("SETNAME:" & newname), CommsResponseTimeout_mS)
        ' ignore any reply
    End Sub

    Public Function SentryTagIsInLiveList(ByVal sentryID As String) As Boolean ' return true if this tag is in the list, set the IPAddress
        Dim match As SentryIdent = New SentryIdent(IPAddressStr:="", SIDstr:=sentryID, NameStr:="")
        ' BinarySearch needs the list sorted with the same comparer. This also leaves
        ' LiveSentryArrayList in SID order.
        LiveSentryArrayList.Sort(SentryIdent.sortBySIDAscending())
        Dim index As Integer = LiveSentryArrayList.BinarySearch(match, SentryIdent.sortBySIDAscending()) ' returns the index of the desired result or negative if not found
        ' If several entries share a SID, any one of them may be matched.
        If index > -1 Then
            CurrentSentryIPAddress = CType(LiveSentryArrayList(index), SentryNetworkInterface.SentryIdent).IPaddressString
            Return True
        Else
            Return False
        End If
    End Function

    Public Function BuildRemoteADMList() As ArrayList ' constructs an ArrayList of live sentries
        RemoteADMList.Clear() ' no current entries

        Dim SentryList As ArrayList = BroadcastLink.Broadcast(System.Text.Encoding.ASCII.GetBytes("STATUS"), 1000)
        Dim thebytes() As Byte
        Dim ADMTag As String
        Dim theEthernetReply As EthernetReply
        Dim MasterID As String
        Dim ADMResult As Byte
        For n As Integer = 0 To SentryList.Count - 1 ' add new ones to the arraylist
            theEthernetReply = CType(SentryList(n), EthernetReply)
            ' This overwrites the current target with each reply, so after the loop it holds the
            ' last replying unit's IP.
            CurrentSentryIP = theEthernetReply.SourceIP
            thebytes = StringBytes(theEthernetReply.Datagram)
            ' The record holds master ID in bytes 0..7, ADM tag in bytes 8..15, result in byte 32,
            ' then zero-separated text after byte 33.
            If thebytes.Length < 33 Then Continue For ' too short to hold the ADM status record
            ADMTag = TagIDAt(thebytes, 8)
            ' This is an ordinal string compare, so any tag with a nonzero digit passes and an
            ' all-zero tag is skipped.
            If ADMTag > "0000000000000000" Then ' there is an ADM operation present, ADM and remote ADM where applicable
                Dim TagData As String = Right(theEthernetReply.Datagram, (Len(theEthernetReply.Datagram) - 33))
                Dim TagList() As String = TagData.Split(Chr(0))
                ' Exactly four zero characters must follow byte 33.
                If TagList.Length = 5 Then
                    MasterID = TagIDAt(thebytes, 0)
                    ADMResult = thebytes(32)
                    Dim theSentryProduct As RemoteADM = New RemoteADM(CurrentSentryIP, ADMTag, MasterID, ADMResult) ' accumulate the list
                    RemoteADMList.Add(theSentryProduct) ' add the list item
                End If
            End If
        Next
        ' This is the shared field itself, and the next call clears it.
        Return RemoteADMList ' return the result - format is ADMTag, sentryID, masterID, result
    End Function

    ' the following two functions write or read a linear block between the specified sentrys external RAM and the supplied buffer
    Public Function WriteToRemoteADM(ByRef theADM As RemoteADM, ByVal remoteblockstart As Integer, ByVal remotelength As Short, ByRef thebuffer() As Byte) As Integer
        ' block must be within the first 4096 bytes of the remote ADMs external RAM.
        CommsLink.RXcount = 0
        Dim localtagstart, localtagend As Integer
        Dim sectiondata(31) As Byte
        CurrentSentryIP = theADM.IPaddress
        Dim ADMTagString As String = theADM.ADMTag
        ' Pages are 32 bytes and each page goes out as its own transfer. For example, start 20 and
        ' length 50 end at 69, giving page 0 (20..31, 12 bytes), page 1 (32..63, 32 bytes) and
        ' page 2 (64..69, 6 bytes).
        If (remoteblockstart \ 32) <> ((remoteblockstart + remotelength - 1) \ 32) Then ' more than one tag will be used
            localtagstart = remoteblockstart ' correct at the block start
            Dim lasttag As Integer = (remoteblockstart + remotelength - 1) \ 32
            For n As Integer = (remoteblockstart \ 32) To lasttag  ' iterate across the blocks that will be used
                If n < lasttag Then
                    localtagend = ((n + 1) * 32 - 1) ' end this tag
                Else
                    localtagend = remoteblockstart + remotelength - 1
                End If
                If n > (remoteblockstart \ 32) Then
                    localtagstart = n * 32
                Else
                    localtagstart = remoteblockstart
                End If
                For m As Integer = 0 To localtagend - localtagstart
                    ' The caller's buffer is indexed from the block start, so page offset
                    ' localtagstart maps to thebuffer(localtagstart - remoteblockstart).
                    sectiondata(m) = thebuffer(m + localtagstart - remoteblockstart)
                Next
                WriteToRemoteADMPage(ADMTagString, CShort(localtagend - localtagstart + 1), localtagstart, sectiondata)
                ' copy a block into this buffer then send to remoteADM
            Next
        Else ' only one block is required 
            For m As Integer = 0 To remotelength - 1
                sectiondata(m) = thebuffer(m)
            Next
            WriteToRemoteADMPage(ADMTagString, remotelength, remoteblockstart, sectiondata)
        End If ' end of the main if
        ' RXcount was zeroed on entry, so this is the total reply bytes for this transfer only,
        ' and 0 means no page got any reply.
        Return CommsLink.RXcount ' give user a guide as not many people will complain about a too short wait

    End Function

    Public Function ReadFromRemoteADM(ByRef theADM As RemoteADM, ByVal remoteblockstart As Integer, ByVal remotelength As Short, ByRef thebuffer() As Byte) As Integer
        ' block must be within the first 4096 bytes of the remote ADMs external RAM.
        CommsLink.RXcount = 0
        Dim localtagstart, localtagend As Integer
        Dim sectiondata(31) As Byte
        CurrentSentryIP = theADM.IPaddress
        Dim ADMTagString As String = theADM.ADMTag
        ' This uses the same 32-byte page split as WriteToRemoteADM, but each page is read before
        ' its bytes are copied out.
        If (remoteblockstart \ 32) <> ((remoteblockstart + remotelength - 1) \ 32) Then ' more than one tag will be used
            localtagstart = remoteblockstart ' correct at the block start
            Dim lasttag As Integer = (remoteblockstart + remotelength - 1) \ 32
            For n As Integer = (remoteblockstart \ 32) To lasttag  ' iterate across the blocks that will be used
                If n < lasttag Then
                    localtagend = ((n + 1) * 32 - 1) ' end this tag
                Else
                    localtagend = remoteblockstart + remotelength - 1
                End If
                If n > (remoteblockstart \ 32) Then
                    localtagstart = n * 32
                Else
                    localtagstart = remoteblockstart
                End If
                ' sectiondata is passed ByRef and may come back as the whole reply array, so only
                ' its first localtagend - localtagstart + 1 bytes are copied.
                ReadFromRemoteADMPage(ADMTagString, CShort(localtagend - localtagstart + 1), localtagstart, sectiondata)
                For m As Integer = 0 To localtagend - localtagstart
                    thebuffer(m + localtagstart - remoteblockstart) = sectiondata(m)
                Next
            Next
        Else ' only one block is required 
            ReadFromRemoteADMPage(ADMTagString, remotelength, remoteblockstart, sectiondata)
            For m As Integer = 0 To remotelength - 1
                thebuffer(m) = sectiondata(m)
            Next
        End If ' end of the main if
        Return CommsLink.RXcount

    End Function

    Public Function ReadMastercountFromSentry(ByRef theADM As RemoteADM) As Integer
        Dim thebytes(3) As Byte
        CurrentSentryIP = theADM.IPaddress
        Read_SentryRAM(RAMaddress:=&H7, NumBytes:=4, DataToRead:=thebytes) ' 4 byte master count
        ' With no reply this is 0.
        Return Bytes2Int32(thebytes, 0)
    End Function

    Public Function TestRemoteADMisLive(ByRef theADM As RemoteADM) As Boolean
        Dim theTag As String
        Dim thebytes(7) As Byte
        CurrentSentryIP = theADM.IPaddress
        Read_SentryRAM(RAMaddress:=&H10, NumBytes:=8, DataToRead:=thebytes) ' read the tag currently held by the sentry
        theTag = TagIDAt(thebytes, 0)
        ' A missing reply decodes as "0000000000000000". BuildRemoteADMList never stores that tag,
        ' so a listed ADM with no reply tests False.
        Return theTag = theADM.ADMTag
    End Function

    Private Sub WaitUntilRemoteAdmTransfersComplete()
        Dim bits(0) As Byte
        Dim retries As Integer = 0
        Dim sendcomplete As Boolean
        Do
            Read_SentryRAM(RAMaddress:=&HF, NumBytes:=1, DataToRead:=bits) ' wait for transfer complete
            If bits.Length = 0 Then ReDim bits(0) ' reallocate if we didn't get anything back
            ' Only the low two bits are tested. A missing reply leaves a zeroed buffer, which
            ' reads as complete and ends the wait.
            sendcomplete = ((bits(0) And &H3) = 0) ' end when we have no outstanding bytes to send
            If Not sendcomplete Then Threading.Thread.Sleep(10) ' pause while we wait
            retries += 1
        Loop Until sendcomplete Or retries > 100 ' wait up to 1 seconds
    End Sub

    Private Sub WriteToRemoteADMPage(ByRef ADMTag As String, remotelength As Short, remoteblockstart As Integer, ByRef thedata() As Byte)
        ' write a block of data to remote ADM RAM
        ' cannot write across page boundary
        Write_SentryRAM(RAMaddress:=&H58, NumBytes:=remotelength, DataToWrite:=thedata)
        ' RAM is ready, now we have a couple of admin bytes to write but it takes too much time to send these two indiv6iually in separate 16 byte writes
        ' dozens of ms to send this page so lets do it one thing at a time
        sentrybuffer(0) = CByte(remoteblockstart Mod 256)
        ' A start of 65536 or more makes CByte throw OverflowException.
        sentrybuffer(1) = CByte(remoteblockstart \ 256)
        sentrybuffer(2) = CByte(remotelength)
        System.Array.ConstrainedCopy(TagBytes(ADMTag), 0, sentrybuffer, 3, 8) ' convert the tag string into the tag bytes
        sentrybuffer(11) = &H1 ' flag to write
        Write_SentryRAM(RAMaddress:=&H4, NumBytes:=12, DataToWrite:=sentrybuffer) ' write a block
        WaitUntilRemoteAdmTransfersComplete()
    End Sub

    Private Sub ReadFromRemoteADMPage(ByRef ADMTag As String, remotelength As Short, remoteblockstart As Integer, ByRef thedata() As Byte)
        ' read a block of data from the remote ADM
        ' cannot read across a page boundary
        sentrybuffer(0) = CByte(remoteblockstart Mod 256)
        sentrybuffer(1) = CByte(remoteblockstart \ 256)
        sentrybuffer(2) = CByte(remotelength)
        System.Array.ConstrainedCopy(TagBytes(ADMTag), 0, sentrybuffer, 3, 8) ' convert the tag string into the tag bytes
        sentrybuffer(11) = &H2 ' flag to read
        Write_SentryRAM(RAMaddress:=&H4, NumBytes:=12, DataToWrite:=sentrybuffer) ' start the read operation
        WaitUntilRemoteAdmTransfersComplete() ' finish our business before reading to ensure that all data is available for this page read
        ' thedata is replaced by the reply datagram, so its length is whatever came back rather
        ' than 32.
        Read_SentryRAM(RAMaddress:=&H58, NumBytes:=32, DataToRead:=thedata) ' transfer page data ' always 32 bytes here
        ' The ReDim has no Preserve, so a short reply becomes 32 zero bytes rather than being
        ' padded.
        If thedata.Length < 32 Then ReDim thedata(0 To 31)
    End Sub

    Public Function ProgramPercentCompleted() As Integer
        If filesize > 0 Then
            ' BytesRead counts echoed bytes against the hex text length. For example, 5000 echoed
            ' bytes of a 20000-character file report 25.
            Return CInt((ProgrammingLink.BytesRead / filesize) * 100)
        Else
            Return 0
        End If
    End Function

    Public Function Program(ByVal bw As System.ComponentModel.BackgroundWorker, ByVal thetargetIP As String, ByVal hexsource As String) As Boolean
        ' performs hex programming from a hex file to the single target node
        ' target must be clean - erased with bootloader loaded

        filesize = hexsource.Length
        sentbytes = 0
        Dim file As New System.IO.StringReader(hexsource)
        If ProgrammingLink.ConnectTo(thetargetIP) Then ' ready to program
            Dim hexline As String = file.ReadLine
            ' Cancellation is checked only between lines, so the line in progress is always sent
            ' whole.
            While Not bw.CancellationPending And hexline IsNot Nothing ' send everything unless we encounter file read error, or until cancel is pressed
                ProgrammingLink.SendLine(hexline & vbCrLf) ' ReadLine drops the crlf that Sentry needs to process the line
                sentbytes += hexline.Length
                hexline = file.ReadLine
            End While
            ProgrammingLink.Disconnect() ' close the link
            ' This returns True once the link opened, even if the upload was cancelled.
            Return True
        End If
        ' Nothing converts to False for a Boolean return.
        Return Nothing ' we got an error starting the TCP link
    End Function

    Public Shared Sub FlushARPCache()
        ' clear the current ARP cache by delcaring an entry as dynamic, this translates in client Xp OS as purging
        Try
            ' Process.Start does not wait, so the arp command's own result is not seen here.
            Process.Start("cmd.exe", "/C arp -d *")
        Catch

        End Try

    End Sub

End Class ' end of Sentry model
