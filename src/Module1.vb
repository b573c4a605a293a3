Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Runtime.InteropServices


Module Module1

    '==============================================================================================

    Structure WAVEFORMAT
        Dim wFormatTag As Short         'format type
        Dim nChannels As Short          'number of channels (i.e. mono, stereo...)
        Dim nSamplesPerSec As Integer   'sample rate
        Dim nAvgBytesPerSec As Integer  'for buffer estimation
        Dim nBlockAlign As Short        'block size of data
        Dim wBitsPerSample As Short     'number of bits per sample of mono data
        Dim cbSize As Short             'the count in bytes of the size of extra
    End Structure


    ''' <summary>
    ''' The pointer fields are 32-bit Integers, so this layout matches the native header only in a
    ''' 32-bit process.
    ''' </summary>
    Structure WAVEHDR
        Dim lpData As Integer           'pointer to locked data buffer
        Dim dwBufferLength As Integer  'length of data buffer
        Dim dwBytesRecorded As Integer 'used for input only
        Dim dwUser As Integer          'for client's use
        Dim dwFlags As Integer         'assorted flags (see defines)
        Dim dwLoops As Integer         'loop control counter
        Dim lpNext As Integer          'reserved for driver
        Dim Reserved As Integer        'reserved for driver
    End Structure

    Declare Function waveInOpen Lib "winmm.dll" (ByRef lphWaveIn As Integer, ByVal uDeviceID As Integer, ByRef lpFormat As WAVEFORMAT, ByVal dwCallback As Integer, ByVal dwInstance As Integer, ByVal dwFlags As Integer) As Integer
    Declare Function waveInStart Lib "winmm.dll" (ByVal hWaveIn As Integer) As Integer
    Declare Function waveInStop Lib "winmm.dll" (ByVal hWaveIn As Integer) As Integer
    Declare Function waveInAddBuffer Lib "winmm.dll" (ByVal hWaveIn As Integer, ByRef lpWaveInHdr As WAVEHDR, ByVal uSize As Integer) As Integer
    Declare Function waveInReset Lib "winmm.dll" (ByVal hWaveIn As Integer) As Integer
    Declare Function waveInPrepareHeader Lib "winmm.dll" (ByVal hWaveIn As Integer, ByRef lpWaveInHdr As WAVEHDR, ByVal uSize As Integer) As Integer
    Declare Function waveInGetErrorText Lib "winmm.dll" Alias "waveInGetErrorTextA" (ByVal errorIN As Integer, ByVal lpText As String, ByVal uSize As Integer) As Integer
    Declare Function waveInClose Lib "winmm.dll" (ByVal hWaveIn As Integer) As Integer
    Declare Function waveInUnprepareHeader Lib "winmm.dll" (ByVal hWaveIn As Integer, ByRef lpWaveInHdr As WAVEHDR, ByVal uSize As Integer) As Integer

    Public Const DEVICEID As Short = 0
    Public Const WHDR_DONE As Integer = &H1 'done bit
    Public fRecording As Boolean
    Public formatW As WAVEFORMAT
    Public inHdr As WAVEHDR
    Public BufferMemory As IntPtr
    Public errorVal As Integer
    Public hWaveIn As Integer
    Public intStatus As Integer
    Public BUFFER_SIZE As Integer


    '==============================================================================================
    '==============================================================================================

    Public SkipAudioSamples As Integer

    '==============================================================================================
    Public Sub StartInput()
        If fRecording = False Then
            'Set the format for recording
            formatW.wFormatTag = 1 'wave_format_PCM
            formatW.nChannels = 1 'mono
            formatW.wBitsPerSample = 16 '16 bits
            formatW.nSamplesPerSec = Form1.intSampleRate
            ' For mono 16-bit, 1 * 16 / 8 = 2 bytes per block. At 44100 Hz the next line gives
            ' 88200 bytes per second.
            formatW.nBlockAlign = formatW.nChannels * formatW.wBitsPerSample / 8
            formatW.nAvgBytesPerSec = formatW.nSamplesPerSec * formatW.nBlockAlign
            formatW.cbSize = 0

            'Allocate global memory for the buffer
            BufferMemory = Marshal.AllocHGlobal(BUFFER_SIZE)

            ' Set up and pre-pare the wave header
            inHdr.lpData = BufferMemory  'pointer to locked databuffer
            ' BUFFER_SIZE must be set before this call. The check after recording compares against
            ' it.
            inHdr.dwBufferLength = BUFFER_SIZE
            inHdr.dwBytesRecorded = 0
            inHdr.dwFlags = 0
            inHdr.dwLoops = 0

            'Open waveform device for input
            errorVal = waveInOpen(hWaveIn, DEVICEID, formatW, 0, 0, 0)
            If errorVal <> 0 Then
                Dim ErrorMessage As String
                ErrorMessage = Space(100) ' Set up buffer for message
                waveInGetErrorText(errorVal, ErrorMessage, Len(ErrorMessage))
                MsgBox(ErrorMessage)
                Marshal.FreeHGlobal(BufferMemory)
                Exit Sub
            End If

            ' Prepare a buffer and add it to the input queue
            errorVal = waveInPrepareHeader(hWaveIn, inHdr, Marshal.SizeOf(inHdr))
            If errorVal <> 0 Then
                Dim ErrorMessage As String
                ErrorMessage = Space(100) ' Set up buffer for message
                waveInGetErrorText(errorVal, ErrorMessage, Len(ErrorMessage))
                MsgBox(ErrorMessage)
                StopInput()
                Exit Sub
            End If

            ' Attach input buffer to waveform device
            errorVal = waveInStart(hWaveIn)

            ' Add a buffer to the queue.  This program will hang here
            ' until the buffer is full and being returned be the Wave
            ' In Device Interface
            ' A failed start skips the add, so its error is the one shown below.
            If errorVal = 0 Then errorVal = waveInAddBuffer(hWaveIn, inHdr, Marshal.SizeOf(inHdr))
            If errorVal <> 0 Then
                Dim ErrorMessage As String
                ErrorMessage = Space(100) ' Set up buffer for message
                waveInGetErrorText(errorVal, ErrorMessage, Len(ErrorMessage))
                MsgBox(ErrorMessage)
                StopInput()
                Exit Sub
            End If

            ' This is set only after open, prepare, start and add all succeed, so a failed start
            ' leaves it False.
            fRecording = True
            intStatus = 0

            ' Loop until the device is finished with the buffer and
            ' its been returned to the application.
            Do
                ' This blocks the calling thread until the device marks the header done.
                intStatus = inHdr.dwFlags And WHDR_DONE
            Loop Until intStatus <> 0

            ' Did we return enough bytes? 
            If (inHdr.dwBytesRecorded <> BUFFER_SIZE) Then
                MsgBox("Error: Wrong number of audio samples!")
            End If
        End If
    End Sub


    Public Sub StopInput()
        'Stopping!
        waveInReset(hWaveIn)
        waveInStop(hWaveIn)
        waveInUnprepareHeader(hWaveIn, inHdr, Len(inHdr))
        waveInClose(hWaveIn)
        ' The memory is freed last, after the device has released it.
        Marshal.FreeHGlobal(BufferMemory) ' clear global memory
        fRecording = False
    End Sub


    Public Sub GetMono16Sample(ByVal sample As Integer, ByRef leftVol As Double)
        'lets read an input buffer
        Dim data As Short = Marshal.ReadInt16(BufferMemory, formatW.nBlockAlign * sample)
        ' Dividing by 32768 maps -32768 to -1.0 and 32767 to about 0.99997.
        leftVol = data / 32768
    End Sub

    '==============================================================================================
    '==============================================================================================
    Public Sub FFT(ByRef N As Integer, ByRef REX() As Double, ByRef IMX() As Double)
        Dim L, LE, LE1, I, J, K, M, IP, NV2, NM1 As Integer
        Dim T, TR, TI, UR, UI, SR, SI As Double

        NM1 = N - 1
        NV2 = N / 2
        ' M is log2(N), for example N = 1024 gives M = 10 butterfly stages.
        M = CInt(Math.Log(N) / Math.Log(2))
        J = NV2

        ' Reorders items into bit-reversed index order. J holds the bit reverse of I, and 0 and
        ' N-1 are their own reverse, so only 1 to N-2 are visited.
        For I = 1 To N - 2
            ' Swapping only when I < J makes each pair swap once.
            If (I < J) Then
                TR = REX(J)
                TI = IMX(J)
                REX(J) = REX(I)
                IMX(J) = IMX(I)
                REX(I) = TR
                IMX(I) = TI
            End If

            K = NV2

            ' This adds one to J counting from the high bit: it clears the leading set bits, then
            ' sets the first clear one.
            Do While (K <= J)
                J = J - K
                K = K / 2
            Loop

            J = J + K
        Next I

        ' Stage L joins blocks of LE1 items into blocks of LE. For example, L = 1 gives LE = 2,
        ' LE1 = 1 and SR = cos(pi) = -1.
        For L = 1 To M
            LE = 2 ^ L
            LE1 = LE / 2
            UR = 1.0#
            UI = 0.0#
            SR = Math.Cos(Math.PI / LE1)
            SI = -Math.Sin(Math.PI / LE1)

            For J = 1 To LE1

                For IP = J - 1 To NM1 Step LE

                    Dim ip2 As Integer = IP + LE1
                    TR = REX(ip2) * UR - IMX(ip2) * UI
                    TI = REX(ip2) * UI + IMX(ip2) * UR
                    REX(ip2) = REX(IP) - TR
                    IMX(ip2) = IMX(IP) - TI
                    REX(IP) = REX(IP) + TR
                    IMX(IP) = IMX(IP) + TI

                Next IP

                ' Turns the twiddle factor UR + iUI by SR + iSI, so step J uses the angle
                ' -(J-1)*pi/LE1 with no trig call per step.
                T = UR
                UR = T * SR - UI * SI
                UI = T * SI + UI * SR
            Next
        Next
    End Sub

End Module
