Imports Xunit

''' <summary>
''' Pins the output of HexConverter.GenerateHexOutput for objdump-style section dumps: an "@" line
''' with an eight-digit hex address, then one uppercase, byte-reversed four-byte word per
''' CRLF-terminated line.
''' </summary>
Public Class HexConverterTests

    <Fact>
    Public Sub TextAndDataBecomeOneRunOfByteReversedWords()
        ' The file-format header line comes before any section, and .data starts at 0020, exactly
        ' where the eight .text words end.
        Dim dump As String =
            "t.o:     file format elf32-tradbigmips" & vbLf & vbLf &
            "Contents of section .text:" & vbLf &
            " 0000 12345678 9abcdef0 00000001 00000002  .4Vx............" & vbLf &
            " 0010 00000003 00000004 00000005 00000006  ................" & vbLf &
            "Contents of section .data:" & vbLf &
            " 0020 0a0b0c0d 0e0f                        ......" & vbLf

        ' Because 0020 directly follows the 32 .text bytes, .data continues under the same
        ' @00000000 line; the two-byte word 0e0f is filled out with zero bytes to 0e0f0000, which
        ' reverses to 00000F0E.
        Assert.Equal("@00000000" & vbCrLf & "78563412" & vbCrLf & "F0DEBC9A" & vbCrLf &
                     "01000000" & vbCrLf & "02000000" & vbCrLf & "03000000" & vbCrLf &
                     "04000000" & vbCrLf & "05000000" & vbCrLf & "06000000" & vbCrLf &
                     "0D0C0B0A" & vbCrLf & "00000F0E" & vbCrLf,
                     HexConverter.GenerateHexOutput(dump))
    End Sub

    <Fact>
    Public Sub SectionsGapsAndRowEndsFollowTheirRules()
        ' The full .text row has no text column; the short last row ends at its text column.
        ' .comment is dropped, and .sdata at 0100 starts a new address line.
        Dim dump As String =
            "Contents of section .text:" & vbLf &
            " 0000 11111111 22222222 33333333 44444444" & vbLf &
            " 0010 55555555 66666666  wwww" & vbLf &
            "Contents of section .comment:" & vbLf &
            " 0000 00474343 3a202847  .GCC: (G" & vbLf &
            "Contents of section .sdata:" & vbLf &
            " 0100 aabbccdd                             ...." & vbLf

        ' .text ends at 0018 after six words, so .sdata at 0100 breaks the run and gets its own
        ' address line; aabbccdd reverses to DDCCBBAA.
        Assert.Equal("@00000000" & vbCrLf & "11111111" & vbCrLf & "22222222" & vbCrLf &
                     "33333333" & vbCrLf & "44444444" & vbCrLf & "55555555" & vbCrLf &
                     "66666666" & vbCrLf &
                     "@00000100" & vbCrLf & "DDCCBBAA" & vbCrLf,
                     HexConverter.GenerateHexOutput(dump))

        ' A dropped section's text column holds hex-looking words ("2006", "1234"); they and
        ' the rows after them are skipped, and the call returns.
        dump =
            "Contents of section .text:" & vbLf &
            " 0000 11111111 22222222 33333333 44444444  ................" & vbLf &
            "Contents of section .rodata:" & vbLf &
            " 0000 59656172 20323030 3620646f 6e652c20  Year 2006 done, " & vbLf &
            " 0010 616c6c20 31323334 20746573 74732070  all 1234 tests p" & vbLf &
            " 0020 61737365 640a0000 00000000 00000000  assed..........." & vbLf &
            "Contents of section .data:" & vbLf &
            " 0000 0a0b0c0d                             ...." & vbLf
        ' Running the call on a task lets a hang fail this test after five seconds instead of
        ' stalling the whole test run.
        Dim run As Task(Of String) = Task.Run(Function() HexConverter.GenerateHexOutput(dump))
        Assert.True(run.Wait(TimeSpan.FromSeconds(5)), "GenerateHexOutput did not return")
        ' .data starts at 0000 while the next address after .text is 0010, so it opens a new
        ' @00000000 line.
        Assert.Equal("@00000000" & vbCrLf & "11111111" & vbCrLf & "22222222" & vbCrLf &
                     "33333333" & vbCrLf & "44444444" & vbCrLf &
                     "@00000000" & vbCrLf & "0D0C0B0A" & vbCrLf,
                     run.Result)
    End Sub

End Class
