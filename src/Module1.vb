' Fetches the public case list for one state from the web API, then the detail record for each
' case, caching each JSON reply on disk for up to an hour, and prints a formatted summary of each
' child to the console. Main drives the flow: GetMissingChildren yields the case keys,
' GetMissingChildDetail turns each key into a ChildDetail, and convertInches, GetPersonAge and the
' three dictionary lookups shape its fields for display. Both fetchers use DownloadString for
' retried requests and AppendLog for size-limited event and error logs under the application
' directory. A design-time list class builds two sample companion entries with a resource avatar
' picture.
Imports System.IO
Imports System.Management
Imports MissingKidSaver.MainWindow
Imports Newtonsoft.Json
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Security.Permissions
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Resources

Module Module1
    Public StartupArgs As String()
    Public previewWndHandle As IntPtr = IntPtr.Zero
    Public settingsWndHandle As IntPtr = IntPtr.Zero
    Public miniPreviewProcIdLogFile As String = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "miniPreviewProcId.log")
    ''' <summary>
    ''' The log files sit beside the executable; AppendLog moves any file that reaches its size
    ''' limit into a LogHistory subfolder and starts a new one.
    ''' </summary>
    Public eventLogFile As String = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "events.log")
    Public errorLogFile As String = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "errors.log")
    ''' <summary>
    ''' Base address of the missing-children API: MISSINGKIDS_API_URL, else the public host.
    ''' </summary>
    Public apiBaseUrl As String = If(Environment.GetEnvironmentVariable("MISSINGKIDS_API_URL"), "https://api.missingkids.org")

    ''' <summary>
    ''' Maps the API's shorthand codes to display text. The dictionaries use the default string
    ''' comparer, so keys match case-sensitively: "ltBrown" is found but "ltbrown" is not.
    ''' </summary>
    Public HairColorsDict As Dictionary(Of String, String) = New Dictionary(Of String, String) From {
                      {"auburn", "Auburn"},
                      {"bald", "Bald"},
                      {"black", "Black"},
                      {"blonde", "Blonde"},
                      {"brown", "Brown"},
                      {"grey", "Grey"},
                      {"ltBrown", "Lt. Brown"},
                      {"red", "Red"},
                      {"saltPepper", "Salt Pepper"},
                      {"sandy", "Sandy"},
                      {"unknown", "Unknown"},
                      {"white", "White"}
                  }

    Public eyeColorsDict As Dictionary(Of String, String) = New Dictionary(Of String, String) From {
                      {"black", "Black"},
                      {"blue", "Blue"},
                      {"brown", "Brown"},
                      {"green", "Green"},
                      {"grey", "Grey"},
                      {"hazel", "Hazel"},
                      {"pink", "Pink"},
                      {"unknown", "Unknown"}
                  }
    Public RaceDict As Dictionary(Of String, String) = New Dictionary(Of String, String) From {
                      {"amInd", "Am. Ind."},
                      {"asian", "Asian"},
                      {"biracial", "Biracial"},
                      {"black", "Black"},
                      {"hispanic", "Hispanic"},
                      {"pacific", "Pacific Islander"},
                      {"unknown", "Unknown"},
                      {"white", "White"}
                  }

    ''' <summary>
    ''' Prints each missing child of the state in the first argument with its case details.
    ''' </summary>
    Public Sub Main(args As String())
        StartupArgs = args
        ' Only the first argument is used, as the state; any others are ignored.
        If args.Length = 0 Then
            Console.WriteLine("Usage: MissingKidSaver <state abbreviation, such as PA>")
            Return
        End If

        Dim persons As List(Of ChildSearchPerson) = GetMissingChildren(args(0))
        ' Nothing means no list could be loaded from cache or network, or the reply lacked
        ' "success"; an empty list prints nothing at all.
        If IsNothing(persons) Then
            Console.WriteLine($"No missing children found for {args(0)}.")
            Return
        End If

        For Each person As ChildSearchPerson In persons
            Dim child As ChildDetail = GetMissingChildDetail(person.orgPrefix, person.caseNumber, person.seqNumber)
            ' A case whose detail cannot be loaded is skipped, so one bad record does not stop the
            ' rest.
            If IsNothing(child) Then Continue For

            Console.WriteLine($"{child.firstName} {child.lastName}")
            ' The age is counted up to today's clock, not up to the missing date.
            Console.WriteLine($"{vbTab}Age Now: {GetPersonAge(child.birthDate)}")
            Console.WriteLine($"{vbTab}Missing Since: {child.missingDate:MMM d, yyyy}")
            Console.WriteLine($"{vbTab}Missing From: {child.missingCity}, {child.missingState}")
            Console.WriteLine($"{vbTab}Height: {convertInches(child.height)}")
            Console.WriteLine($"{vbTab}Weight: {child.weight}")
            Console.WriteLine($"{vbTab}Hair: {GetHairColor(child.hairColor)}")
            Console.WriteLine($"{vbTab}Eyes: {GetEyeColor(child.eyeColor)}")
            Console.WriteLine($"{vbTab}Race: {GetRace(child.race)}")
        Next
    End Sub

    ' Returns string value of given shorthand hair color. If not in dictionary, returns given shorthand
    Public Function GetHairColor(shorthand As String) As String
        Dim returnVal As String = shorthand

        ' The indexer throws on an unknown key and on Nothing, and the empty Catch swallows both,
        ' so the preset shorthand survives: "ltBrown" gives "Lt. Brown" but "LtBrown" comes back
        ' unchanged.
        Try
            returnVal = HairColorsDict(shorthand)
        Catch ex As Exception

        End Try

        Return returnVal
    End Function


    ' Returns string value of given shorthand eye color. If not in dictionary, returns given shorthand
    Public Function GetEyeColor(shorthand As String) As String
        Dim returnVal As String = shorthand

        ' Same swallow-and-fall-back lookup as GetHairColor, with the same case-sensitive keys.
        Try
            returnVal = eyeColorsDict(shorthand)
        Catch ex As Exception

        End Try

        Return returnVal
    End Function

    ' Returns string value of given shorthand race. If not in dictionary, returns given shorthand
    Public Function GetRace(shorthand As String) As String
        Dim returnVal As String = shorthand

        ' Same swallow-and-fall-back lookup as GetHairColor, with the same case-sensitive keys.
        Try
            returnVal = RaceDict(shorthand)
        Catch ex As Exception

        End Try

        Return returnVal
    End Function

    ''' <summary>
    ''' Formats a length in inches as feet, whole inches and a sixteenth-based fraction, working on
    ''' the text forms of the numbers and cutting at the last '.'. For 65 the feet text is
    ''' "5.416667", cut to "5"; the rest, 65 - 60 = 5, has no '.', so the fraction is 0 and the
    ''' result is 5'5".
    ''' </summary>
    Public Function convertInches(ByVal inchesToConvert)
        Dim convertedText As String
        Dim Feet As String, Inches As String, Part(2) As String
        ' The quotient passes through text and back to Single, so Feet starts as a decimal such as
        ' 5.416667 before its whole part is cut out.
        Dim decimalFeet As Single = CStr(inchesToConvert / 12)

        Feet = decimalFeet
        ' to establish error mode
        On Error Resume Next
        ' The position of the last '.' minus one is the number of whole-feet digits that Left
        ' keeps.
        Dim strNum As Integer = InStrRev(CStr(decimalFeet), ".") - 1
        'If InStrRev returns a -1, do not try to use it in Left
        If strNum >= 0 Then
            Feet = Left(CStr(decimalFeet), strNum)
        Else
            Feet = decimalFeet
        End If

        ' If the cut raised an error, Feet falls back to the full decimal text.
        If Err.Number Then
            Err.Clear()
            Feet = decimalFeet
        End If

        ' These are the inches left after the whole feet. Feet is text, converted for the
        ' multiplication; for 65.5 this gives 65.5 - 60 = 5.5.
        Part(1) = inchesToConvert - (Feet * 12)
        ' Right keeps the '.' and the digits after it, so "5.5" yields ".5", read as 0.5. With no
        ' '.' the whole number comes back instead, and the next line zeroes it: "5" gives 5, then
        ' 0.
        Part(2) = CSng(Right(Part(1), Len(CStr(Part(1))) - InStrRev(CStr(Part(1)), ".") + 1))
        If InStrRev(CStr(Part(2)), ".") = 0 Then Part(2) = 0

        ' to establish error mode
        On Error Resume Next
        Dim indexOfDecimal As Integer = (InStrRev(CStr(Part(1)), ".") - 1)
        'If InStrRev returns a -1, do not try to use it in Left
        If indexOfDecimal >= 0 Then
            ' The whole inches are the digits before the '.', so 5.5 gives 5, and the fraction
            ' case below adds " 1/2" to make 5'5 1/2".
            Inches = CSng(Left(CStr(Part(1)), indexOfDecimal))
        Else
            Inches = CStr(Part(1))
        End If
        If Err.Number Then
            Inches = CStr(Part(1))
        End If

        ' Each case takes the first sixteenth step at or above the fraction, so values round up:
        ' 0.3 becomes 5/16. Part(2) is text but is compared numerically.
        Select Case Part(2)
            Case 0
                convertedText = ""
            Case Is <= 0.125
                convertedText = " 1/8"
            Case Is <= 0.1875
                convertedText = " 3/16"
            Case Is <= 0.25
                convertedText = " 1/4"
            Case Is <= 0.3125
                convertedText = " 5/16"
            Case Is <= 0.375
                convertedText = " 3/8"
            Case Is <= 0.4375
                convertedText = " 7/16"
            Case Is <= 0.5
                convertedText = " 1/2"
            Case Is <= 0.5625
                convertedText = " 9/16"
            Case Is <= 0.625
                convertedText = " 5/8"
            Case Is <= 0.6875
                convertedText = " 11/16"
            Case Is <= 0.75
                convertedText = " 3/4"
            Case Is <= 0.8125
                convertedText = " 13/16"
            Case Is <= 0.875
                convertedText = " 7/8"
            ' A fraction above 7/8 shows no fraction and counts as one more whole inch, and 12
            ' inches carry into one more foot. Inches and Feet are text here, so the + adds
            ' numerically only because the string is converted to a number.
            Case Is <= 1.0
                convertedText = ""
                Inches = Inches + 1
                If Inches = 12 Then Feet = Feet + 1 : Inches = 0
            Case Else
                convertedText = ""
        End Select

        Return Feet & "'" & Inches & convertedText & ChrW(34)
    End Function

    ''' <summary>
    ''' Each round first requests with ByPassProxy True and the given Timeout, then, on failure,
    ''' with ByPassProxy False and Timeout + 1000. If both fail, Timeout grows by 1000, and another
    ''' round runs while it stays under 10000. With the default 5000 that allows five rounds (5000
    ''' through 9000) and up to ten requests.
    ''' </summary>
    Public Function DownloadString(ByVal URL As String, Optional ByVal Timeout As Integer = 5000) As String
        Dim l_str_Return As String = ""
        Dim l_ex As Exception = Nothing
        Do
            Try
                Using l_clnt As New TimedWebClient() With {.Timeout = Timeout, .ByPassProxy = True}
                    l_clnt.Encoding = Encoding.UTF8
                    l_str_Return = l_clnt.DownloadString(URL)
                End Using
            Catch ex As Exception
                l_ex = ex
                Try
                    Using l_clnt As New TimedWebClient() With {.Timeout = Timeout + 1000, .ByPassProxy = False}
                        l_clnt.Encoding = Encoding.UTF8
                        l_str_Return = l_clnt.DownloadString(URL)
                    End Using
                Catch exc As Exception
                    l_ex = exc
                    Timeout = Timeout + 1000
                    If Timeout < 10000 Then
                        Continue Do
                    End If
                End Try
            End Try
            ' Reached after a success, or once the Timeout limit ends the retries.
            Exit Do
        Loop

        ' Only the last exception is kept. It is rethrown when no text was obtained, so callers
        ' see a failure instead of an empty string; a non-empty reply after earlier failures is
        ' returned normally.
        If (String.IsNullOrEmpty(l_str_Return)) AndAlso Not IsNothing(l_ex) Then Throw l_ex

        Return l_str_Return
    End Function

    ''' <summary>
    ''' Returns one case's detail record. A cached JSON file under childDetail, named from the three
    ''' keys, is used while it is under an hour old; otherwise the record is downloaded. The result
    ''' is Nothing when nothing usable is found.
    ''' </summary>
    Public Function GetMissingChildDetail(ByVal orgPrefix As String,
                                          ByVal CaseNum As String,
                                          Optional ByVal seqNumber As String = "NoSeqNum") As ChildDetail

        Dim returnVal As ChildDetail = Nothing
        Dim childDetailLocation As String = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "childDetail")
        Dim childDetailFile As String = System.IO.Path.Combine(childDetailLocation, orgPrefix & CaseNum & seqNumber & ".json")
        Dim downloadChildDetail As Boolean = False

        ' If childDetail folder doesn't exist, create it!
        If Not File.Exists(childDetailLocation) Then IO.Directory.CreateDirectory(childDetailLocation)

        ' If local file exists and is less than an hour old, don't bother download new copy
        If File.Exists(childDetailFile) Then
            Dim lastModified As Date = IO.File.GetLastWriteTime(childDetailFile)
            Dim fileAge As Long = DateDiff(DateInterval.Minute, lastModified, Now)
            Dim str As String = $"Info - {Now.ToString} -- Module1.GetMissingChildDetail(orgPrefix={orgPrefix}, CaseNum={CaseNum}, seqNumber={seqNumber})"
            str &= $"{vbCrLf}{vbTab}{System.IO.Path.GetFileName(childDetailFile)} ~lfLastModified = {lastModified}"
            str &= $"{vbCrLf}{vbTab}{System.IO.Path.GetFileName(childDetailFile)} ~FileAge = {fileAge}{vbCrLf}{vbCrLf}"

            ' An info entry is written on every cache check, whether the file is fresh or stale.
            AppendLog(MissingKidSaver.eventLogFile, str)

            ' DateDiff in minutes counts the minute boundaries between the write time and now, so
            ' 60 or more forces a download.
            If DateDiff(DateInterval.Minute, lastModified, Now) >= 60 Then downloadChildDetail = True
        Else
            downloadChildDetail = True
        End If

        If Not downloadChildDetail Then
            ' This cache read sits outside any Try, so an unreadable or malformed file raises to
            ' the caller.
            Dim converted As ChildDetailRoot = JsonConvert.DeserializeObject(Of ChildDetailRoot)(File.ReadAllText(childDetailFile))

            If Not IsNothing(converted) Then returnVal = converted.childBean
        Else
            Try
                Dim childDetailJson As String = DownloadString($"{apiBaseUrl}/missingkids/servlet/JSONDataServlet?action=childDetail&orgPrefix={orgPrefix}&caseNum={CaseNum}&seqNum=1&caseLang=en_US&searchLang=en_US&LanguageId=en_US", 5000)

                ' A reply without the text "success" is neither saved nor parsed. The stale cache
                ' is not used in that case either, so the result stays Nothing.
                If childDetailJson.Contains("success") Then
                    ' Save Child Detail
                    File.WriteAllText(childDetailFile, childDetailJson)

                    Dim converted As ChildDetailRoot = JsonConvert.DeserializeObject(Of ChildDetailRoot)(childDetailJson)

                    If Not IsNothing(converted) Then returnVal = converted.childBean
                End If
            Catch ex As Exception
                Dim str As String = $"Error - {Now.ToString} -- Module1.GetMissingChildDetail(orgPrefix={orgPrefix}, CaseNum={CaseNum}, seqNumber={seqNumber})"
                str &= $"{vbCrLf}{vbTab}{ex.Message}"
                Dim indentedStackTrace As String = ex.StackTrace.Replace("\n", "\n" & vbTab & vbTab).Replace("   ", vbTab & vbTab)
                str = $"{str}{vbCrLf}{indentedStackTrace}{vbCrLf}{vbCrLf}"

                AppendLog(errorLogFile, str)

                ' After a network or parse error, the old file serves as a fallback however old it
                ' is; this parse is itself unguarded.
                If File.Exists(childDetailFile) Then
                    Dim converted As ChildDetailRoot = JsonConvert.DeserializeObject(Of ChildDetailRoot)(File.ReadAllText(childDetailFile))

                    If Not IsNothing(converted) Then returnVal = converted.childBean
                End If
            End Try
        End If

        Return returnVal
    End Function

    ''' <summary>
    ''' Follows the same cache-then-download flow as GetMissingChildDetail, keyed by a file named
    ''' after the state in childList. The search asks for all case types, ordered most recent first,
    ''' and returns the reply's persons list.
    ''' </summary>
    Public Function GetMissingChildren(ByVal stateAbbr As String) As List(Of ChildSearchPerson)
        Dim returnVal As List(Of ChildSearchPerson) = Nothing
        Dim missingChildrenLocation As String = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "childList")
        Dim missingChildrenFile As String = System.IO.Path.Combine(missingChildrenLocation, stateAbbr & ".json")
        Dim downloadMissingChildren As Boolean = False

        ' If childList folder doesn't exist, create it!
        If Not File.Exists(missingChildrenLocation) Then IO.Directory.CreateDirectory(missingChildrenLocation)

        ' If local file exists, check it's file age. If less than an hour old, don't download!
        If File.Exists(missingChildrenFile) Then
            Dim lastModified As Date = IO.File.GetLastWriteTime(missingChildrenFile)
            Dim fileAge As Long = DateDiff(DateInterval.Minute, lastModified, Now)
            Dim str As String = $"Info - {Now.ToString} -- Module1.GetMissingChildren(stateAbbr={stateAbbr})"
            str &= $"{vbCrLf}{vbTab}{System.IO.Path.GetFileName(missingChildrenFile)} ~lfLastModified = {lastModified}"
            str &= $"{vbCrLf}{vbTab}{System.IO.Path.GetFileName(missingChildrenFile)} ~FileAge = {fileAge}{vbCrLf}{vbCrLf}"

            AppendLog(MissingKidSaver.eventLogFile, str)

            If DateDiff(DateInterval.Minute, lastModified, Now) >= 60 Then downloadMissingChildren = True
        Else
            downloadMissingChildren = True
        End If

        If Not downloadMissingChildren Then
            ' Attempt to load the local copy. 
            Dim converted As ChildSearchRoot = JsonConvert.DeserializeObject(Of ChildSearchRoot)(File.ReadAllText(missingChildrenFile))

            If Not IsNothing(converted) Then returnVal = converted.persons
        Else
            Try
                Dim missingChildJson As String = DownloadString($"{apiBaseUrl}/missingkids/servlet/JSONDataServlet?action=publicSearch&searchLang=en_US&search=new&LanguageId=en_US&caseType=All&zip=&firstName=&lastName=&orderBy=MostRecent&subjToSearch=child&missCity=&missState={stateAbbr}&missCountry=All&fromDate=&toDate=&age_1=&age_2=&ageMissing_1=&ageMissing_2=&race=All&hairColor=All&eyeColor=All", 5000)

                ' If there was no error on download, update the json file
                If missingChildJson.Contains("success") Then
                    ' Update local file
                    File.WriteAllText(missingChildrenFile, missingChildJson)

                    ' Attempt to load the updated copy.
                    Dim converted As ChildSearchRoot = JsonConvert.DeserializeObject(Of ChildSearchRoot)(missingChildJson)

                    If Not IsNothing(converted) Then returnVal = converted.persons
                End If
            Catch ex As Exception
                Dim str As String = $"Error - {Now.ToString} -- Module1.GetMissingChildren(stateAbbr={stateAbbr})"
                str &= $"{vbCrLf}{vbTab}{ex.Message}"
                Dim indentedStackTrace As String = ex.StackTrace.Replace("\n", "\n" & vbTab & vbTab).Replace("   ", vbTab & vbTab)
                str = $"{str}{vbCrLf}{indentedStackTrace}{vbCrLf}{vbCrLf}"
                AppendLog(errorLogFile, str)

                ' we had an error downloading updated copy, see if the local file exists, if so, load it!
                If File.Exists(missingChildrenFile) Then
                    Dim converted As ChildSearchRoot = JsonConvert.DeserializeObject(Of ChildSearchRoot)(File.ReadAllText(missingChildrenFile))

                    If Not IsNothing(converted) Then returnVal = converted.persons
                End If
            End Try
        End If

        Return returnVal
    End Function

    ''' <summary>
    ''' Starts from the year difference minus one, then adds one once this year's birthday has
    ''' passed or is today. AndAlso binds tighter than OrElse, so the test reads "later month, or
    ''' same month and day not earlier". With a year difference of 15 and a birthday on day 15 of
    ''' month 6, day 14 of month 6 gives 14 and day 15 gives 15.
    ''' </summary>
    Public Function GetPersonAge(ByVal Birthday As Date) As Integer
        Dim startDate As Date = Now
        Return startDate.Year - Birthday.Year - 1 + IIf(startDate.Month > Birthday.Month OrElse startDate.Month = Birthday.Month AndAlso Not startDate.Day < Birthday.Day, 1, 0)
    End Function

    ''' <summary>
    ''' Asks WMI for the CommandLine of the Win32_Process with this id. SingleOrDefault gives
    ''' Nothing when no process matches, and the null-conditional chain then returns Nothing instead
    ''' of throwing; a null CommandLine value also yields Nothing.
    ''' </summary>
    Public Function GetProcessCommandLine(ProcessId As Integer) As String
        Using processSearcher As New ManagementObjectSearcher("SELECT CommandLine FROM Win32_Process WHERE ProcessId = " & ProcessId)
            Using processList As ManagementObjectCollection = processSearcher.Get()
                Return processList.Cast(Of ManagementBaseObject)().SingleOrDefault()?.Item("CommandLine")?.ToString()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Appends text to a log, first rolling the file over once FromTo reports its byte length as 2
    ''' or more in Megabyte units. Rollover moves the file into LogHistory and renames it with a
    ''' number: the count of history files starting with the base name, plus one. With events_1.log
    ''' and events_2.log present it becomes events_3.log, and the entry then starts a new file at
    ''' the original path.
    ''' </summary>
    Public Sub AppendLog(ByVal LogFilePath As String, ByVal LogEntry As String)
        ' Any failure, in rollover or in the append, is swallowed, so logging never raises to the
        ' caller, but the entry is lost.
        Try
            Dim rolloverlog As Boolean = False

            If IO.File.Exists(LogFilePath) Then
                Dim fileInfo As New IO.FileInfo(LogFilePath)
                Dim len As Long = fileInfo.Length

                If Utils.Bytes.modBytes.FromTo(Utils.Bytes.modBytes.Unit.Byte, len, Utils.Bytes.modBytes.Unit.Megabyte) >= 2 Then
                    rolloverlog = True
                End If

                If rolloverlog Then
                    Dim movedLogFilePath As String = System.IO.Path.Combine(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "LogHistory"), System.IO.Path.GetFileName(LogFilePath))
                    Dim LogHistoryFolder As String = System.IO.Path.GetDirectoryName(movedLogFilePath)

                    If Not IO.Directory.Exists(LogHistoryFolder) Then IO.Directory.CreateDirectory(LogHistoryFolder)

                    Dim fileNameOnly As String = System.IO.Path.GetFileNameWithoutExtension(movedLogFilePath)
                    ' The count is taken before MoveFile, so the file being moved is not included;
                    ' any file whose name starts with the base name counts.
                    Dim movedFileList() As String = System.IO.Directory.GetFiles(LogHistoryFolder, fileNameOnly & "*")
                    My.Computer.FileSystem.MoveFile(LogFilePath, movedLogFilePath)
                    Dim movedFileName As String = System.IO.Path.GetFileName(movedLogFilePath).Replace(fileNameOnly, fileNameOnly & "_" & (movedFileList.Length + 1))
                    ' Rename: events.log -> events_x.log
                    My.Computer.FileSystem.RenameFile(movedLogFilePath, movedFileName)
                End If
            End If

            System.IO.File.AppendAllText(LogFilePath, LogEntry)
        Catch ex As Exception

        End Try
    End Sub
End Module

''' <summary>
''' This class is specifically to help with displaying designtime data in code behind
''' </summary>
''' <remarks>Using a List(Of) instead of ObservableCollection(Of) for code simplicity</remarks>
Public Class DesignTimeListOfOtherPersonShortInfo
    Inherits List(Of OtherPersonShortInfo)

    ''' <summary>
    ''' Win32 call that frees the GDI bitmap handle made by GetHbitmap.
    ''' </summary>
    Private Declare Function DeleteObject Lib "gdi32" (ByVal hObject As IntPtr) As Boolean

    ''' <summary>
    ''' Converts a GDI+ bitmap to a WPF BitmapImage by encoding it as BMP into memory and loading
    ''' those bytes as the image's stream. If any step throws, the BitmapImage is returned
    ''' uninitialised, with no source.
    ''' </summary>
    Private Function Bitmap2BitmapImage(bitmap As System.Drawing.Bitmap) As BitmapImage
        Dim hBitmap As IntPtr = bitmap.GetHbitmap()
        Dim retval As BitmapImage = New BitmapImage()
        Try
            Dim bmpSrc As System.Windows.Media.Imaging.BitmapSource = System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(hBitmap, IntPtr.Zero, System.Windows.Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions)
            Dim enc As New BmpBitmapEncoder()
            Dim memoryStream As New MemoryStream()
            enc.Frames.Add(BitmapFrame.Create(bmpSrc))
            enc.Save(memoryStream)
            retval.BeginInit()
            ' The image gets a fresh stream over a copy of the bytes, so closing the encoding
            ' stream afterwards leaves its source intact.
            retval.StreamSource = New MemoryStream(memoryStream.ToArray())
            retval.EndInit()
            memoryStream.Close()
        Catch ex As Exception

        Finally
            ' The handle is freed whether or not the conversion succeeds, since garbage collection
            ' does not release GDI handles.
            DeleteObject(hBitmap)
        End Try

        Return retval
    End Function

    ''' <summary>
    ''' Fills the list with two sample companion entries for designer preview; the numeric ages
    ''' become strings through implicit conversion in the dictionary initializer.
    ''' </summary>
    Public Sub New()
        Dim tmpOtherShortPerson As OtherPersonShortInfo

        tmpOtherShortPerson = New OtherPersonShortInfo With {
            .companionType = "Family Acquaintenance",
            .personName = "Jane Doe",
            .personPhoto = Bitmap2BitmapImage(My.Resources.AvatarProfilePic),
            .personDetailsDict = New Dictionary(Of String, String) From {{"Age Now:", 36}, {"Missing Since:", "Sep 12, 1981"}, {"Missing From:", "Philipsburg, Philipsburg, PA"}}
        }

        Add(tmpOtherShortPerson)
        tmpOtherShortPerson = New OtherPersonShortInfo With {
                    .companionType = "Abductor",
                    .personName = "John Doe",
                    .personPhoto = Bitmap2BitmapImage(My.Resources.AvatarProfilePic),
                    .personDetailsDict = New Dictionary(Of String, String) From {{"Age Now:", 53}, {"Missing Since:", "Mon, Mar 07 2022"}, {"Missing From:", "Philipsburg, PA"}}
                }

        Add(tmpOtherShortPerson)
    End Sub
End Class
