' Runs a background loop that polls one device number through the HSMS module and sends each
' received message to a handler class. The constructor stores the device number, allocates one 64
' KiB unmanaged block and starts the thread. thread_poll then calls D_PollDevice over and over and
' passes every result except -10 to AnalizePollResult. For results 1 and 2, that method receives
' the message into the shared block and picks a handler from a key that combines stream and
' function; other results are logged and their transaction id is freed. The loop runs until
' stop_poll sets this instance's flag, and the thread frees the block itself as it exits.
Imports System.Threading
Imports System.Runtime.InteropServices

''' <summary>
''' Each instance owns one thread, one device number and one receive block. Creating an instance
''' starts polling at once, so callers need no separate start call, and stop_poll is the only member
''' here that ends the loop.
''' </summary>
Public Class poll_thread
    ''' <summary>
    ''' Kept so the thread object stays referenced. Nothing in this class joins or aborts it, so
    ''' stopping relies only on abort_flag.
    ''' </summary>
    Private p_thread As Thread
    ''' <summary>
    ''' Device number passed to every D_PollDevice call; it is set once in New and not changed
    ''' afterwards.
    ''' </summary>
    Private dvno As Integer
    ''' <summary>
    ''' Unmanaged receive block of 65536 bytes. It is allocated in New and released by thread_poll
    ''' after its loop ends, so nothing may use it once the thread has exited.
    ''' </summary>
    Private poll_buff As IntPtr

    ''' <summary>
    ''' Request keys, all with odd function numbers, stored as stream * 256 + function so they
    ''' compare directly with the sf value built in AnalizePollResult. The sums spell out the stream
    ''' part: for S5F1, 1024 + 256 + 1 = 5 * 256 + 1 = 1281, and for S15F3, 2560 + 1024 + 256 + 3 =
    ''' 15 * 256 + 3 = 3843.
    ''' </summary>
    Const X_S1F1 As Integer = 256 + 1
    Const X_S1F3 As Integer = 256 + 3
    Const X_S1F11 As Integer = 256 + 11
    Const X_S1F13 As Integer = 256 + 13
    Const X_S1F15 As Integer = 256 + 15
    Const X_S1F17 As Integer = 256 + 17
    Const X_S2F13 As Integer = 512 + 13
    Const X_S2F15 As Integer = 512 + 15
    Const X_S2F23 As Integer = 512 + 23
    Const X_S2F29 As Integer = 512 + 29
    Const X_S2F31 As Integer = 512 + 31
    Const X_S2F33 As Integer = 512 + 33
    Const X_S2F35 As Integer = 512 + 35
    Const X_S2F37 As Integer = 512 + 37
    Const X_S2F41 As Integer = 512 + 41
    Const X_S2F43 As Integer = 512 + 43
    Const X_S2F45 As Integer = 512 + 45
    Const X_S2F47 As Integer = 512 + 47
    Const X_S2F49 As Integer = 512 + 49
    Const X_S3F17 As Integer = 768 + 17
    Const X_S3F23 As Integer = 768 + 23
    Const X_S3F25 As Integer = 768 + 25
    Const X_S3F27 As Integer = 768 + 27
    Const X_S5F1 As Integer = 1024 + 256 + 1
    Const X_S5F3 As Integer = 1024 + 256 + 3
    Const X_S5F5 As Integer = 1024 + 256 + 5
    Const X_S6F1 As Integer = 1024 + 512 + 1
    Const X_S6F11 As Integer = 1024 + 512 + 11
    Const X_S6F15 As Integer = 1024 + 512 + 15
    Const X_S6F19 As Integer = 1024 + 512 + 19
    Const X_S6F23 As Integer = 1024 + 512 + 23
    Const X_S7F1 As Integer = 1536 + 256 + 1
    Const X_S7F3 As Integer = 1536 + 256 + 3
    Const X_S7F5 As Integer = 1536 + 256 + 5
    Const X_S7F17 As Integer = 1536 + 256 + 17
    Const X_S7F19 As Integer = 1536 + 256 + 19
    Const X_S7F23 As Integer = 1536 + 256 + 23
    Const X_S7F25 As Integer = 1536 + 256 + 25
    Const X_S7F27 As Integer = 1536 + 256 + 27
    Const X_S7F29 As Integer = 1536 + 256 + 29
    Const X_S10F1 As Integer = 2048 + 512 + 1
    Const X_S10F3 As Integer = 2048 + 512 + 3
    Const X_S10F5 As Integer = 2048 + 512 + 5
    Const X_S14F9 As Integer = 2560 + 1024 + 9
    Const X_S14F11 As Integer = 2560 + 1024 + 11
    Const X_S15F3 As Integer = 2560 + 1024 + 256 + 3
    Const X_S15F5 As Integer = 2560 + 1024 + 256 + 5
    Const X_S15F7 As Integer = 2560 + 1024 + 256 + 7
    Const X_S15F9 As Integer = 2560 + 1024 + 256 + 9
    Const X_S15F13 As Integer = 2560 + 1024 + 256 + 13
    Const X_S15F17 As Integer = 2560 + 1024 + 256 + 17
    Const X_S16F5 As Integer = 3072 + 1024 + 5
    Const X_S16F11 As Integer = 3072 + 1024 + 11
    Const X_S16F15 As Integer = 3072 + 1024 + 15
    Const X_S16F17 As Integer = 3072 + 1024 + 17
    Const X_S16F19 As Integer = 3072 + 1024 + 19
    Const X_S16F21 As Integer = 3072 + 1024 + 21
    Const X_S16F27 As Integer = 3072 + 1024 + 27

    ''' <summary>
    ''' Reply keys, each one more than its request key, so S1F2 = 258 follows S1F1 = 257. Both keys
    ''' of a pair go to the same handler class: the odd key to recv_req and the even key to
    ''' recv_rsp.
    ''' </summary>
    Const X_S1F2 As Integer = 256 + 2
    Const X_S1F4 As Integer = 256 + 4
    Const X_S1F12 As Integer = 256 + 12
    Const X_S1F14 As Integer = 256 + 14
    Const X_S1F16 As Integer = 256 + 16
    Const X_S1F18 As Integer = 256 + 18
    Const X_S2F14 As Integer = 512 + 14
    Const X_S2F16 As Integer = 512 + 16
    Const X_S2F24 As Integer = 512 + 24
    Const X_S2F30 As Integer = 512 + 30
    Const X_S2F32 As Integer = 512 + 32
    Const X_S2F34 As Integer = 512 + 34
    Const X_S2F36 As Integer = 512 + 36
    Const X_S2F38 As Integer = 512 + 38
    Const X_S2F42 As Integer = 512 + 42
    Const X_S2F44 As Integer = 512 + 44
    Const X_S2F46 As Integer = 512 + 46
    Const X_S2F48 As Integer = 512 + 48
    Const X_S2F50 As Integer = 512 + 50
    Const X_S3F18 As Integer = 768 + 18
    Const X_S3F24 As Integer = 768 + 24
    Const X_S3F26 As Integer = 768 + 26
    Const X_S3F28 As Integer = 768 + 28
    Const X_S5F2 As Integer = 1024 + 256 + 2
    Const X_S5F4 As Integer = 1024 + 256 + 4
    Const X_S5F6 As Integer = 1024 + 256 + 6
    Const X_S6F2 As Integer = 1024 + 512 + 2
    Const X_S6F12 As Integer = 1024 + 512 + 12
    Const X_S6F16 As Integer = 1024 + 512 + 16
    Const X_S6F20 As Integer = 1024 + 512 + 20
    Const X_S6F24 As Integer = 1024 + 512 + 24
    Const X_S7F2 As Integer = 1536 + 256 + 2
    Const X_S7F4 As Integer = 1536 + 256 + 4
    Const X_S7F6 As Integer = 1536 + 256 + 6
    Const X_S7F18 As Integer = 1536 + 256 + 18
    Const X_S7F20 As Integer = 1536 + 256 + 20
    Const X_S7F24 As Integer = 1536 + 256 + 24
    Const X_S7F26 As Integer = 1536 + 256 + 26
    Const X_S7F28 As Integer = 1536 + 256 + 28
    Const X_S7F30 As Integer = 1536 + 256 + 30
    Const X_S10F2 As Integer = 2048 + 512 + 2
    Const X_S10F4 As Integer = 2048 + 512 + 4
    Const X_S10F6 As Integer = 2048 + 512 + 6
    Const X_S14F10 As Integer = 2560 + 1024 + 10
    Const X_S14F12 As Integer = 2560 + 1024 + 12
    Const X_S15F4 As Integer = 2560 + 1024 + 256 + 4
    Const X_S15F6 As Integer = 2560 + 1024 + 256 + 6
    Const X_S15F8 As Integer = 2560 + 1024 + 256 + 8
    Const X_S15F10 As Integer = 2560 + 1024 + 256 + 10
    Const X_S15F14 As Integer = 2560 + 1024 + 256 + 14
    Const X_S15F18 As Integer = 2560 + 1024 + 256 + 18
    Const X_S16F6 As Integer = 3072 + 1024 + 6
    Const X_S16F12 As Integer = 3072 + 1024 + 12
    Const X_S16F16 As Integer = 3072 + 1024 + 16
    Const X_S16F18 As Integer = 3072 + 1024 + 18
    Const X_S16F20 As Integer = 3072 + 1024 + 20
    Const X_S16F22 As Integer = 3072 + 1024 + 22
    Const X_S16F28 As Integer = 3072 + 1024 + 28

    ''' <summary>
    ''' Per instance, so stop_poll ends only the loop of this instance.
    ''' </summary>
    Private abort_flag As Integer = 0    'thread stop signal  0: run, 1:stop

    ''' <summary>
    ''' The fields the thread reads are assigned before Start, so the loop never sees an unset
    ''' device number or an unallocated buffer pointer. The block is 1024 * 64 = 65536 bytes, the
    ''' same size AnalizePollResult later passes as the buffer length.
    ''' </summary>
    Sub New(ByVal dvno As Integer)

        Me.dvno = dvno
        ' The flag is cleared before the thread starts, so the new loop runs.
        abort_flag = 0
        poll_buff = Marshal.AllocCoTaskMem(1024 * 64)

        p_thread = New Thread(New ThreadStart(AddressOf thread_poll))
        ' Polling begins here, so the loop may already be running when New returns.
        p_thread.Start()

    End Sub

    ''' <summary>
    ''' Only asks the loop to end and returns at once without waiting. The loop reads the flag at
    ''' its next check, so a poll or dispatch already under way finishes first. The buffer is freed
    ''' after that, on the polling thread.
    ''' </summary>
    Sub stop_poll()
        abort_flag = 1
    End Sub

    Private Sub thread_poll()
        Dim ret As Integer
        ' One message structure is reused for every poll. Because AnalizePollResult takes it
        ' ByRef, the buffer pointer and length set there remain in it for later iterations.
        Dim msg As New DSHMSG
        ' trid starts at 0 and is passed to every poll, then on to whichever receive or free call
        ' follows in AnalizePollResult.
        Dim trid As Integer = 0

        Do While (abort_flag = 0)
            ret = HSMS.D_PollDevice(dvno, msg, trid)
            ' A result of -10 is not dispatched. The thread sleeps 10 ms and polls again, which
            ' stops the loop from spinning at full speed while -10 keeps coming back.
            If ret = -10 Then
                Thread.Sleep(10)
            Else
                ' Every other result, including negative codes, goes to AnalizePollResult with the
                ' same device number and transaction id, so -10 never reaches that method.
                AnalizePollResult(ret, dvno, msg, trid)
            End If
        Loop

        ' The block is freed only after the loop exits, on this same thread, so no receive in this
        ' instance can still be writing into it. A new instance allocates its own block.
        Marshal.FreeCoTaskMem(poll_buff)

    End Sub


    ''' <summary>
    ''' eix selects the action. 1 and 2 mean a message is received and dispatched. -14 and -11 are
    ''' logged with their own text, and anything else is logged with eix and trid. All three
    ''' non-receive branches free the transaction id.
    ''' </summary>
    Private Sub AnalizePollResult(ByVal eix As Integer, ByVal dvno As Integer, ByRef smsg As DSHMSG, ByVal trid As Integer)
        Dim ret As Integer
        Dim ei As Integer = eix
        Dim s As Integer = smsg.stream
        Dim f As Integer = smsg.function
        ' Key for the dispatch below. For S6F11, 6 * 256 + 11 = 1547, which equals X_S6F11 = 1024
        ' + 512 + 11. Multiplying the stream by 256 keeps the keys of different streams apart as
        ' long as function numbers stay below 256.
        Dim sf As Integer = s * 256 + f

        ' The raw eix is logged before 2 is folded into 1, so the log still shows which of the two
        ' arrived. The stream and function come from smsg as D_PollDevice left it, before any
        ' receive.
        formMain.OutLog("                  ! Poll ei=" & eix.ToString & " S" & s.ToString & "F" & f.ToString)

        ' Result 2 takes the same receive-and-dispatch path as result 1.
        If ei = 2 Then
            ei = 1
        End If

        Select Case ei

            Case 1
                ' Every received message reuses this instance's one block. A handler that wants the
                ' data after its call returns must copy it out first, because the next receive
                ' overwrites it.
                smsg.buffer = poll_buff
                ' Passes the capacity of poll_buff to D_Receive. It must stay equal to the 1024 *
                ' 64 bytes allocated in New, or the receive could be told the block is larger than
                ' it is.
                smsg.length = 1024 * 64
                ret = HSMS.D_Receive(trid, smsg)

                ' A negative receive result is only logged. No handler runs and trid is not freed
                ' in this branch.
                If ret < 0 Then
                    formMain.OutLog(" !!!!! D_Receive() error")
                Else

                    ' Every case calls exactly one handler and passes the received message and its
                    ' trid unchanged. A key with no case, meaning a stream and function not listed
                    ' here, leaves the Select without calling anything.
                    Select Case sf

                        Case X_S1F1
                            ' S1F1 = 257 arrives here. Its reply, S1F2 = 258, goes to recv_rsp of
                            ' the same class just below, and every later pair follows this
                            ' pattern.
                            s1f1_class.recv_req(smsg, trid)

                        Case X_S1F2
                            s1f1_class.recv_rsp(smsg, trid)

                        Case X_S1F3
                            s1f3_class.recv_req(smsg, trid)

                        Case X_S1F4
                            s1f3_class.recv_rsp(smsg, trid)

                        Case X_S1F11
                            s1f11_class.recv_req(smsg, trid)

                        Case X_S1F12
                            s1f11_class.recv_rsp(smsg, trid)

                        Case X_S1F13
                            s1f13_class.recv_req(smsg, trid)

                        Case X_S1F14
                            s1f13_class.recv_rsp(smsg, trid)

                        Case X_S1F15
                            s1f15_class.recv_req(smsg, trid)

                        Case X_S1F16
                            s1f15_class.recv_rsp(smsg, trid)

                        Case X_S1F17
                            s1f17_class.recv_req(smsg, trid)

                        Case X_S1F18
                            s1f17_class.recv_rsp(smsg, trid)

                        Case X_S2F13
                            s2f13_class.recv_req(smsg, trid)

                        Case X_S2F14
                            s2f13_class.recv_rsp(smsg, trid)

                        Case X_S2F15
                            s2f15_class.recv_req(smsg, trid)

                        Case X_S2F16
                            s2f15_class.recv_rsp(smsg, trid)

                        Case X_S2F23
                            s2f23_class.recv_req(smsg, trid)

                        Case X_S2F24
                            s2f23_class.recv_rsp(smsg, trid)

                        Case X_S2F29
                            s2f29_class.recv_req(smsg, trid)

                        Case X_S2F30
                            s2f29_class.recv_rsp(smsg, trid)

                        Case X_S2F31
                            s2f31_class.recv_req(smsg, trid)

                        Case X_S2F32
                            s2f31_class.recv_rsp(smsg, trid)

                        Case X_S2F33
                            s2f33_class.recv_req(smsg, trid)

                        Case X_S2F34
                            s2f33_class.recv_rsp(smsg, trid)

                        Case X_S2F35
                            s2f35_class.recv_req(smsg, trid)

                        Case X_S2F36
                            s2f35_class.recv_rsp(smsg, trid)

                        Case X_S2F37
                            s2f37_class.recv_req(smsg, trid)

                        Case X_S2F38
                            s2f37_class.recv_rsp(smsg, trid)

                        Case X_S2F41
                            s2f41_class.recv_req(smsg, trid)

                        Case X_S2F42
                            s2f41_class.recv_rsp(smsg, trid)

                        Case X_S2F43
                            s2f43_class.recv_req(smsg, trid)

                        Case X_S2F44
                            s2f43_class.recv_rsp(smsg, trid)

                        Case X_S2F45
                            s2f45_class.recv_req(smsg, trid)

                        Case X_S2F46
                            s2f45_class.recv_rsp(smsg, trid)

                        Case X_S2F47
                            s2f47_class.recv_req(smsg, trid)

                        Case X_S2F48
                            s2f47_class.recv_rsp(smsg, trid)

                        Case X_S2F49
                            s2f49_class.recv_req(smsg, trid)

                        Case X_S2F50
                            s2f49_class.recv_rsp(smsg, trid)

                        ' Stream 3 keys start at 768 = 3 * 256, so S3F17 = 785 and its reply S3F18
                        ' = 786.
                        Case X_S3F17
                            s3f17_class.recv_req(smsg, trid)

                        Case X_S3F18
                            s3f17_class.recv_rsp(smsg, trid)

                        Case X_S3F23
                            s3f23_class.recv_req(smsg, trid)

                        Case X_S3F24
                            s3f23_class.recv_rsp(smsg, trid)

                        Case X_S3F25
                            s3f25_class.recv_req(smsg, trid)

                        Case X_S3F26
                            s3f25_class.recv_rsp(smsg, trid)

                        Case X_S3F27
                            s3f27_class.recv_req(smsg, trid)

                        Case X_S3F28
                            s3f27_class.recv_rsp(smsg, trid)

                        Case X_S5F1
                            s5f1_class.recv_req(smsg, trid)

                        Case X_S5F2
                            s5f1_class.recv_rsp(smsg, trid)

                        Case X_S5F3
                            s5f3_class.recv_req(smsg, trid)

                        Case X_S5F4
                            s5f3_class.recv_rsp(smsg, trid)

                        Case X_S5F5
                            s5f5_class.recv_req(smsg, trid)

                        Case X_S5F6
                            s5f5_class.recv_rsp(smsg, trid)

                        Case X_S6F1
                            s6f1_class.recv_req(smsg, trid)

                        Case X_S6F2
                            s6f1_class.recv_rsp(smsg, trid)

                        Case X_S6F11
                            s6f11_class.recv_req(smsg, trid)

                        Case X_S6F12
                            s6f11_class.recv_rsp(smsg, trid)

                        Case X_S6F15
                            s6f15_class.recv_req(smsg, trid)

                        Case X_S6F16
                            s6f15_class.recv_rsp(smsg, trid)

                        Case X_S6F19
                            s6f19_class.recv_req(smsg, trid)

                        Case X_S6F20
                            s6f19_class.recv_rsp(smsg, trid)

                        Case X_S6F23
                            s6f23_class.recv_req(smsg, trid)

                        Case X_S6F24
                            s6f23_class.recv_rsp(smsg, trid)

                        Case X_S7F1
                            s7f1_class.recv_req(smsg, trid)

                        Case X_S7F2
                            s7f1_class.recv_rsp(smsg, trid)

                        Case X_S7F3
                            s7f3_class.recv_req(smsg, trid)

                        Case X_S7F4
                            s7f3_class.recv_rsp(smsg, trid)

                        Case X_S7F5
                            s7f5_class.recv_req(smsg, trid)

                        Case X_S7F6
                            s7f5_class.recv_rsp(smsg, trid)

                        Case X_S7F17
                            s7f17_class.recv_req(smsg, trid)

                        Case X_S7F18
                            s7f17_class.recv_rsp(smsg, trid)

                        Case X_S7F19
                            s7f19_class.recv_req(smsg, trid)

                        Case X_S7F20
                            s7f19_class.recv_rsp(smsg, trid)

                        Case X_S7F23
                            s7f23_class.recv_req(smsg, trid)

                        Case X_S7F24
                            s7f23_class.recv_rsp(smsg, trid)

                        Case X_S7F25
                            s7f25_class.recv_req(smsg, trid)

                        Case X_S7F26
                            s7f25_class.recv_rsp(smsg, trid)

                        Case X_S7F27
                            s7f27_class.recv_req(smsg, trid)

                        Case X_S7F28
                            s7f27_class.recv_rsp(smsg, trid)

                        Case X_S7F29
                            s7f29_class.recv_req(smsg, trid)

                        Case X_S7F30
                            s7f29_class.recv_rsp(smsg, trid)

                        ' Stream 10 keys use 2048 + 512 = 2560 = 10 * 256, giving S10F1 = 2561.
                        Case X_S10F1
                            s10f1_class.recv_req(smsg, trid)

                        Case X_S10F2
                            s10f1_class.recv_rsp(smsg, trid)

                        Case X_S10F3
                            s10f3_class.recv_req(smsg, trid)

                        Case X_S10F4
                            s10f3_class.recv_rsp(smsg, trid)

                        Case X_S10F5
                            s10f5_class.recv_req(smsg, trid)

                        Case X_S10F6
                            s10f5_class.recv_rsp(smsg, trid)

                        Case X_S14F9
                            s14f9_class.recv_req(smsg, trid)

                        Case X_S14F10
                            s14f9_class.recv_rsp(smsg, trid)

                        Case X_S14F11
                            s14f11_class.recv_req(smsg, trid)

                        Case X_S14F12
                            s14f11_class.recv_rsp(smsg, trid)

                        Case X_S15F3
                            s15f3_class.recv_req(smsg, trid)

                        Case X_S15F4
                            s15f3_class.recv_rsp(smsg, trid)

                        Case X_S15F5
                            s15f5_class.recv_req(smsg, trid)

                        Case X_S15F6
                            s15f5_class.recv_rsp(smsg, trid)

                        Case X_S15F7
                            s15f7_class.recv_req(smsg, trid)

                        Case X_S15F8
                            s15f7_class.recv_rsp(smsg, trid)

                        Case X_S15F9
                            s15f9_class.recv_req(smsg, trid)

                        Case X_S15F10
                            s15f9_class.recv_rsp(smsg, trid)

                        Case X_S15F13
                            s15f13_class.recv_req(smsg, trid)

                        Case X_S15F14
                            s15f13_class.recv_rsp(smsg, trid)

                        Case X_S15F17
                            s15f17_class.recv_req(smsg, trid)

                        Case X_S15F18
                            s15f17_class.recv_rsp(smsg, trid)

                        Case X_S16F5
                            s16f5_class.recv_req(smsg, trid)

                        Case X_S16F6
                            s16f5_class.recv_rsp(smsg, trid)

                        Case X_S16F11
                            s16f11_class.recv_req(smsg, trid)

                        Case X_S16F12
                            s16f11_class.recv_rsp(smsg, trid)

                        Case X_S16F15
                            s16f15_class.recv_req(smsg, trid)

                        Case X_S16F16
                            s16f15_class.recv_rsp(smsg, trid)

                        Case X_S16F17
                            s16f17_class.recv_req(smsg, trid)

                        Case X_S16F18
                            s16f17_class.recv_rsp(smsg, trid)

                        Case X_S16F19
                            s16f19_class.recv_req(smsg, trid)

                        Case X_S16F20
                            s16f19_class.recv_rsp(smsg, trid)

                        Case X_S16F21
                            s16f21_class.recv_req(smsg, trid)

                        Case X_S16F22
                            s16f21_class.recv_rsp(smsg, trid)

                        ' S16F27 = 3072 + 1024 + 27 = 4123, and its reply S16F28 = 4124 is the
                        ' highest key in this table.
                        Case X_S16F27
                            s16f27_class.recv_req(smsg, trid)

                        Case X_S16F28
                            s16f27_class.recv_rsp(smsg, trid)
                    End Select
                End If

            ' The log text reports -14 as a T3 timeout, naming the stream and function from smsg.
            ' The trid is freed because this branch does no receive that would use it.
            Case -14
                formMain.OutLog(" !!!!! D_SendRequest() T3 Time Out S" & s.ToString & "F" & f.ToString)
                HSMS.D_FreeTrid(trid)
            ' -11 is logged as a message that was not delivered, with stream and function, and its
            ' trid is freed the same way as for -14.
            Case -11
                formMain.OutLog(" !!!!! D_SendRequest() Not Deliverd S" & s.ToString & "F" & f.ToString)
                HSMS.D_FreeTrid(trid)

            ' Every remaining result, including 0 and negative codes other than -14 and -11, lands
            ' here. It is logged with eix and trid and the trid is freed, and no message is read
            ' from the device.
            Case Else
                formMain.OutLog(" !!!!! eix = " & eix.ToString & "  trid = " & trid.ToString)
                HSMS.D_FreeTrid(trid)

        End Select

    End Sub

End Class
