''' <summary>
''' Stand-in for the MIDI output device, which is not to be had here: it takes each short MIDI
''' message that playback sends and prints it on standard output, e.g. "MIDI 90 3C 64".
''' </summary>
Public Module MidiOut
    Public Sub ShortMessage(ByVal Status As Integer, ByVal Data1 As Integer, ByVal Data2 As Integer)
        Console.WriteLine("MIDI {0:X2} {1:X2} {2:X2}", Status, Data1, Data2)
    End Sub
End Module
