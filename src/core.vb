''' <summary>
''' Upgrades location files: Main keeps asking for a path until "exit" or the end of input, and
''' rewrites each existing file's entries into a new tagged form under a "conv" name. Entries are
''' gathered into one string and only written once the END_OF_LOCATIONS marker is reached, so any
''' failure leaves no output.
''' </summary>
Module core

    Sub Main()
        Console.WriteLine("Welcome in the Location Converter! With this, you can upgrade the location files created by v1.1 or below.")
        Console.WriteLine()
        Console.WriteLine("Please type in the path of the file! If it is in the same directory as Location Converter, the filename is enough.")

        Dim filepath As String
        Dim converted As String
        Dim lineread As String
        Dim line As String()

        filepath = Console.ReadLine()

        ' Lowercased, so "EXIT" also quits; the end of input (Nothing) quits too.
        While filepath IsNot Nothing AndAlso LCase(filepath) <> "exit"
            If System.IO.File.Exists(filepath) = True Then
                Dim strmReader As System.IO.StreamReader = Nothing
                Try
                    strmReader = New System.IO.StreamReader(filepath, System.Text.Encoding.Unicode)
                    Dim strmWriter As System.IO.StreamWriter
                    converted = ""
                    lineread = ""
                    ' The first line is discarded, so the input must start with a header line
                    ' before its entries.
                    strmReader.ReadLine()
                    ' If the marker is missing, ReadLine returns Nothing, which VB treats as
                    ' unequal to the marker, so Split throws and the failure message appears.
                    While (lineread <> "END_OF_LOCATIONS")
                        lineread = strmReader.ReadLine()
                        If (lineread <> "END_OF_LOCATIONS") Then
                            line = (lineread.Split("|"c))
                            ' A line without a pipe becomes "0|" plus the line; "C:|Games|a|b|c|d"
                            ' becomes "1|C:\Games|a|b|c|d". With two to five fields, indexing
                            ' throws, and fields after the sixth are dropped.
                            If line.Length = 1 Then
                                converted = converted & "0|" & lineread & vbCrLf
                            Else
                                converted = converted & "1|" & line(0) & "\" & line(1) & "|" & line(2) & "|" & line(3) & "|" & line(4) & "|" & line(5) & vbCrLf
                            End If
                        End If
                    End While
                    strmReader.Close()
                    ' GetFileName strips the directory, so output lands in the working directory
                    ' and overwrites any file of that name.
                    strmWriter = New System.IO.StreamWriter("conv" & System.IO.Path.GetFileName(filepath), False, System.Text.Encoding.Unicode)
                    strmWriter.WriteLine("START_LOCATIONS")
                    strmWriter.Write(converted)
                    ' Write, not WriteLine, so the file ends on the marker with no trailing line
                    ' break.
                    strmWriter.Write("END_OF_LOCATIONS")
                    strmWriter.Close()
                    Console.WriteLine()
                    Console.WriteLine("Succesful upgrade. Output file: conv" & System.IO.Path.GetFileName(filepath))
                    filepath = Console.ReadLine()
                Catch ex As Exception
                    If strmReader IsNot Nothing Then strmReader.Close()
                    Console.WriteLine("Upgrade: failed")
                    filepath = Console.ReadLine()
                End Try
            Else
                Console.WriteLine("This file doesn't exist!")
                filepath = Console.ReadLine()
            End If
        End While
        End
    End Sub

End Module
