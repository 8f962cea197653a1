''' <summary>
''' Runs the built converter as a child process in a fresh temporary folder, types file names and an
''' exit word into its input, then checks its printed text and the files it left. Each Start needs a
''' later Finish, which closes input, waits, collects output and disposes the process.
''' </summary>
Public Class CoreTests

    ' Starts the built program in the folder and types the lines.
    Private Shared Function Start(folder As String, ParamArray typed As String()) As Process
        ' The dll is taken from the test output folder and run through dotnet, so relative names
        ' typed later resolve against the temporary folder.
        Dim program = Process.Start(New ProcessStartInfo("dotnet", Path.Combine(AppContext.BaseDirectory, "LocationConverter.dll")) With {
            .WorkingDirectory = folder, .RedirectStandardInput = True, .RedirectStandardOutput = True})
        program.StandardInput.Write(String.Join(vbLf, typed) & vbLf)
        Return program
    End Function

    ' Ends the input, waits for the program to quit and returns what it printed since.
    Private Shared Function Finish(program As Process) As String
        Using program
            ' Reading starts before input is closed, so a program writing a lot cannot stall on a
            ' full output pipe while the wait below runs.
            Dim output = program.StandardOutput.ReadToEndAsync()
            program.StandardInput.Close()
            Dim ended = program.WaitForExit(30000)
            ' A hung program is killed before the assertion fails, so it never outlives the test.
            If Not ended Then program.Kill()
            Assert.True(ended, "the program did not quit")
            Return output.Result
        End Using
    End Function

    <Fact>
    Public Sub UpgradesAFileTypedByItsFullPath()
        Dim folder = Directory.CreateTempSubdirectory().FullName
        Dim locations = Path.Combine(folder, "MyLocs.txt")
        ' The file is written as UTF-16; the expected result numbers lines from 0 and turns only
        ' the first separator of "a|b|c|d|e|f" into a backslash.
        File.WriteAllText(locations, "LOCATIONS" & vbCrLf & "Home" & vbCrLf & "a|b|c|d|e|f" & vbCrLf & "END_OF_LOCATIONS", Encoding.Unicode)
        Dim output = Finish(Start(folder, locations, "exit"))
        Assert.Contains("Succesful upgrade. Output file: convMyLocs.txt", output)
        Assert.Equal({"START_LOCATIONS", "0|Home", "1|a\b|c|d|e|f", "END_OF_LOCATIONS"},
                     File.ReadAllLines(Path.Combine(folder, "convMyLocs.txt"), Encoding.Unicode))
    End Sub

    <Fact>
    Public Sub ReportsMissingAndBrokenFilesAndQuitsOnExitInCapitals()
        Dim folder = Directory.CreateTempSubdirectory().FullName
        ' short.txt has three fields instead of six; unended.txt lacks the END_OF_LOCATIONS line.
        File.WriteAllText(Path.Combine(folder, "short.txt"), "LOCATIONS" & vbCrLf & "a|b|c" & vbCrLf & "END_OF_LOCATIONS", Encoding.Unicode)
        File.WriteAllText(Path.Combine(folder, "unended.txt"), "LOCATIONS" & vbCrLf & "Home", Encoding.Unicode)
        Dim output = Finish(Start(folder, "missing.txt", "short.txt", "unended.txt", "EXIT"))
        Assert.Contains("This file doesn't exist!", output)
        ' The missing file prints its own message, so only the other two count as failed.
        Assert.Equal(2, Regex.Matches(output, "Upgrade: failed").Count)
        Assert.Empty(Directory.GetFiles(folder, "conv*"))
        ' Once its upgrade fails, the file is released while the program waits; the end of input quits.
        Dim program = Start(folder, "unended.txt")
        Dim said = ""
        For line = 1 To 4
            said = program.StandardOutput.ReadLine()
        Next
        Assert.Equal("Upgrade: failed", said)
        ' Opening with FileShare.None throws if the program still holds the file.
        File.Open(Path.Combine(folder, "unended.txt"), FileMode.Open, FileAccess.ReadWrite, FileShare.None).Close()
        ' No exit word was typed, so only closing input can end the program.
        Finish(program)
    End Sub

End Class
