' Simulates a speed camera that checks typed-in registration plates against a file of owner
' records and logs the speeders. For each plate, a random travel time over one mile gives a speed.
' If that speed is over 60 mph and the plate has the format two letters, two digits, a space and
' three letters, dataTable.csv is scanned and every row whose first field matches adds a message
' to an in-memory list. When the user stops, the list is printed and then appended to
' speeding_file.txt.
Imports System.IO
Imports System.Text.RegularExpressions

Module Module1

    Sub Main()
        Dim speedings As New List(Of String)

        Dim continueSpeeding As String
        Dim speedLimit As Integer = 60

        continueSpeeding = "Y"

        Dim generatorNum As New System.Random 'generatorNum is used for generating HitTimes
        Dim pattern As New Regex("^[A-Z]{2}\d{2} [A-Z]{3}$") 'pattern is for the validation of registration plate

        ' The True argument opens the file in append mode, so lines from earlier runs are kept;
        ' the Using block flushes and closes it after the final list is written.
        Using speedings_writer As New StreamWriter("speeding_file.txt", True)

            Do While continueSpeeding = "Y"

                Dim regNum As String
                Dim hitTimes As Integer
                Dim hitSpeed As Single
                Dim hitSpeedRound As Single

                Console.WriteLine("Enter the registration plate")
                regNum = Console.ReadLine()
                Debug.Print(regNum)
                ' Next excludes its upper bound, so this gives 40 to 80 seconds in ticks; 60 s
                ' gives 60 mph, 40 s gives 90 mph and 80 s gives 45 mph.
                hitTimes = generatorNum.Next(400000000, 800000001)
                'hitTimes is taken as TimeSpan ticks (100 nanoseconds each)
                Debug.Print(hitTimes)
                Dim hitTimeSpan As New TimeSpan(hitTimes)
                'calculate Speed by the equation v = d/t (time is hours and distance is miles)
                hitSpeed = 1 / hitTimeSpan.TotalHours


                'round the speed result with 1 number after the decimal point.
                hitSpeedRound = Math.Round(hitSpeed, 1)
                Console.WriteLine("speed is " & Math.Round(hitSpeed, 1))
                Debug.Print("speed2 is " & hitSpeedRound)

                ' Uppercasing before the match lets lowercase input pass the uppercase-only
                ' pattern.
                regNum = regNum.ToUpper()

                Dim match As Match = pattern.Match(regNum)
                ' The test is on the rounded speed, so 60.04 rounds to 60.0 and is not flagged.
                If (hitSpeedRound > speedLimit And match.Success) Then
                    Dim speedData_reader As New StreamReader("dataTable.csv")
                    Do Until speedData_reader.Peek() = -1
                        Dim ownerDetails As String()
                        ' The plate itself is used as an unanchored pattern, so a row also matches
                        ' when its first field merely contains the plate.
                        Dim regNumPattern As New Regex(regNum)
                        Dim dataRow As String

                        'Put result of Readline into dataRow
                        dataRow = speedData_reader.ReadLine()
                        Debug.Print(dataRow)
                        'Split the dataRow
                        ownerDetails = dataRow.Split(",")

                        Debug.Print(ownerDetails(0))
                        'Check if regNum Matches one of the plates in the database
                        Dim regMatch As Match = regNumPattern.Match(ownerDetails(0))

                        If regMatch.Success Then

                            Console.ForegroundColor = ConsoleColor.Red
                            Console.WriteLine("SPEEDING!")
                            Console.ForegroundColor = ConsoleColor.White

                            ' Each matching row needs at least nine comma-separated fields, or the
                            ' indexing below throws.
                            Dim speedOver = (ownerDetails(0) &
                                         " was travelling: " &
                                         Math.Round(hitSpeedRound - speedLimit, 1) &
                                         " mph over the speed limt (60 mph) and belongs to " &
                                         ownerDetails(1) & " " &
                                         ownerDetails(2) & " of " &
                                         ownerDetails(3) & ", " &
                                         ownerDetails(4) & ", " &
                                         ownerDetails(5) & ", " &
                                         ownerDetails(6) & ", " &
                                         ownerDetails(7) & ", " &
                                         ownerDetails(8))

                            'add speeding info to string speeding
                            speedings.Add(speedOver)
                        End If

                    Loop

                    speedData_reader.Close()
                End If


                Console.WriteLine("Would you like to continue? (Y/N)")
                ' Any answer other than Y, including a blank line, ends the loop.
                continueSpeeding = Console.ReadLine().ToUpper()
            Loop

            Console.WriteLine("The speeding list is:")
            For Each item In speedings
                Console.WriteLine(item)

                speedings_writer.WriteLine(item)

            Next
        End Using

        Console.WriteLine("Press enter to quit")
        Console.ReadLine()
    End Sub

End Module
