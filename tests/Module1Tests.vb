Imports System.IO
Imports Xunit

' Runs Module1.Main on typed input, in a working folder of the test's own that holds a small data table.
Public Class Module1Tests

    ''' <summary>
    ''' Matches the single data table row written in Run, with its name and address fields joined in
    ''' the form the speeding list prints them.
    ''' </summary>
    Private Const Owner As String = "John Smith of 12, High Street, Newtown, Kent, England, TN1 2AB"

    ' Enters each plate, answers "Y" between them and "N" after the last; returns the output and speeding_file.txt.
    Private Shared Function Run(plates As String(), Optional priorFile As String = Nothing) As (Output As String(), SavedFile As String())
        ' Each call gets a fresh temporary folder, so no test sees another test's
        ' speeding_file.txt; the Finally block deletes it.
        Dim folder = Directory.CreateTempSubdirectory().FullName
        File.WriteAllText(Path.Combine(folder, "dataTable.csv"), "AB12 CDE,John,Smith,12,High Street,Newtown,Kent,England,TN1 2AB" & vbLf)
        ' Seeding an existing speeding file lets a test check that earlier content survives the
        ' run.
        If priorFile IsNot Nothing Then File.WriteAllText(Path.Combine(folder, "speeding_file.txt"), priorFile)
        Dim output As New StringWriter()
        ' The console streams and working directory are process-wide, so they are saved here and
        ' restored in Finally, even if Main throws.
        Dim oldIn = Console.In, oldOut = Console.Out, oldFolder = Directory.GetCurrentDirectory()
        Try
            Directory.SetCurrentDirectory(folder)
            ' For plates {"A", "B"} this gives "A\nY\nB\nN\n\n": each plate but the last is
            ' followed by Y, then N ends the loop, and the blank line answers the quit prompt.
            Console.SetIn(New StringReader(String.Join(vbLf & "Y" & vbLf, plates) & vbLf & "N" & vbLf & vbLf))
            Console.SetOut(output)
            Module1.Main()
            ' The file is read before Finally deletes the folder; ReadAllLines throws if Main
            ' never created it.
            Return (output.ToString().Split(Environment.NewLine), File.ReadAllLines("speeding_file.txt"))
        Finally
            Console.SetIn(oldIn)
            Console.SetOut(oldOut)
            Directory.SetCurrentDirectory(oldFolder)
            Directory.Delete(folder, True)
        End Try
    End Function

    ''' <summary>
    ''' Drops the nine-character "speed is " prefix, so "speed is 72.5" yields 72.5.
    ''' </summary>
    Private Shared Function PrintedSpeeds(lines As String()) As List(Of Decimal)
        Return lines.Where(Function(l) l.StartsWith("speed is ")).Select(Function(l) Decimal.Parse(l.Substring(9))).ToList()
    End Function

    ' For each speed line, whether "SPEEDING!" follows it.
    Private Shared Function SpeedingFlags(lines As String()) As List(Of Boolean)
        ' The range stops one short of the end, so lines(i + 1) always exists.
        Return Enumerable.Range(0, lines.Length - 1).Where(Function(i) lines(i).StartsWith("speed is ")).
            Select(Function(i) lines(i + 1) = "SPEEDING!").ToList()
    End Function

    <Fact>
    Public Sub ChecksEachPlateSpeedUntilN()
        ' Five rounds of four plates give 20 entries, so exactly 20 speed lines are expected.
        Dim output = Run(Enumerable.Repeat({"AB12CDE", "", "hello", "ZZ99 ZZZ"}, 5).SelectMany(Function(p) p).ToArray()).Output

        Dim speeds = PrintedSpeeds(output)
        Assert.Equal(20, speeds.Count)
        Assert.All(speeds, Sub(s) Assert.InRange(s, 45D, 90D))
        ' The header followed at once by the quit prompt means the speeding list is empty.
        Assert.Equal({"The speeding list is:", "Press enter to quit"}, output.SkipWhile(Function(l) Not l.StartsWith("The speeding")).Take(2))
    End Sub

    <Fact>
    Public Sub FlagsListedPlateTypedInLowerCaseWhenOver60()
        Dim output = Run(Enumerable.Repeat("ab12 cde", 40).ToArray()).Output

        Dim speeds = PrintedSpeeds(output)
        ' A flag must follow a speed exactly when it is above 60, so a speed of exactly 60 is not
        ' flagged.
        Assert.Equal(speeds.Select(Function(s) s > 60).ToList(), SpeedingFlags(output))
        Assert.Contains(True, SpeedingFlags(output))
    End Sub

    <Fact>
    Public Sub NeverFlagsMalformedOrUnlistedPlates()
        For Each plate In {"AB12CDE", "", "ZZ99 ZZZ"}
            Dim output = Run(Enumerable.Repeat(plate, 30).ToArray()).Output

            ' This requires a speed above 60, so the missing flags are caused by the plate and not
            ' by slow speeds.
            Assert.Contains(PrintedSpeeds(output), Function(s) s > 60)
            Assert.DoesNotContain(True, SpeedingFlags(output))
        Next
    End Sub

    <Fact>
    Public Sub SpeedingListGivesMphOverAndAppendsToFile()
        Dim result = Run(Enumerable.Repeat("ab12 cde", 40).ToArray(), "earlier line" & vbLf)

        ' A speed of 72.5 gives "AB12 CDE was travelling: 12.5 mph over ...", with the plate
        ' written as in the table. The text must match Main's output character for character.
        Dim expected = PrintedSpeeds(result.Output).Where(Function(s) s > 60).Select(
            Function(s) "AB12 CDE was travelling: " & (s - 60) & " mph over the speed limt (60 mph) and belongs to " & Owner).ToList()
        Assert.NotEmpty(expected)
        Assert.Equal(expected, result.Output.SkipWhile(Function(l) l <> "The speeding list is:").Skip(1).TakeWhile(Function(l) l <> "Press enter to quit"))
        ' The earlier line stays first, which shows the list is appended to the file and does not
        ' overwrite it.
        Assert.Equal(expected.Prepend("earlier line"), result.SavedFile)
    End Sub

End Class
