Imports System.Net



Module Worker
    Private regBoss As New clsRegistry
    Private myBaseRegKey = "SOFTWARE\ElbeTra\Emergency Broadcast System"

    Public Const prgName As String = "SolriNix"
    Private logItAll As Boolean = False

    Private web As New WebClient

    Private myHTML() As Byte 'For downloaded web page to go in
    Private myHTMLString As String 'Web page as string, gets split by delimiters also
    Public Const msgPage As String = "https://ebs.example/ebs/emsg.htm" 'URL we want to download

    Private ctrlWebsite As String = "https://ebs.example/ebs/emsgctrl.htm" 'same as msgPage, but length differences

    Private controlArray() As String
    Private appPath As String = Application.StartupPath

    Public msgID As UInt32 = 0
    Private arg As String   'command line argument, from argument array below
    Public msg As String = ""   'message for logging command

    Private cmdArgs As String
    Private msgIDSeen As UInt32 = 0
    Public Const sleepyTime As UInt32 = 60 'sleep time in seconds

    Public debugMode As Boolean = False

    ''' <summary>
    ''' Only an exact "Y" in field 1 counts as active; unlike the run mode, this field is not
    ''' trimmed.
    ''' </summary>
    Private Function checkForMessage() As Boolean
        Dim bMessage As Boolean = False


        'Should now be an array of 5
        If controlArray(1) = "Y" Then
            bMessage = True
        End If

        Return bMessage
    End Function

    Public Function displayTestMessages() As Boolean

        Dim bDisplay As Boolean = False
        Dim dtmValue As Integer
        Dim bVal As Object = New Object


        Dim bReadSuccess As Boolean = False


        bReadSuccess = regBoss.ReadValue(regBoss.HKeyCurrentUser, myBaseRegKey, "dtm", bVal)
        If bReadSuccess Then
            dtmValue = bVal
        Else
            dtmValue = 0
        End If


        ' Only a stored value of exactly 1 enables test messages; a missing value or any other
        ' value disables them.
        If dtmValue = 1 Then
            bDisplay = True
        End If

        If dtmValue <> 0 And dtmValue <> 1 Then
            bDisplay = False
        End If

        bVal = Nothing

        Return bDisplay

    End Function

    Public Function doIt() As Boolean
        'Return value of doIt is meaningless and nothing assigned to this variable anyway
        'Will need to be kept to zero value, unless something needs to be passed back to caller

        Dim msgComing As Boolean = False
        Dim bVal As Object = New Object


        Dim bReadSuccess As Boolean = False


        'Wrapping inside a try/catch seems to be what we need to do when command line argument is dodgey
        Try
            myHTML = web.DownloadData(ctrlWebsite)
        Catch ex As Exception

            'If we can't download our file
            If ex.Message.Contains("Could not establish trust relationship for the SSL") Then
                msg = "We don't trust the SSL certificate from the Emergency Broadcast server. Please contact the software provider (BRIRAVIO) for an updated SSL certificate."
                If debugMode Then
                    MsgBox(msg)
                End If
                logIt(msg, 101, 2)
                msg = ""
            Else
                msg = "Error in connecting to Emergency Broadcast server."
                If logItAll Then
                    logIt(msg, 101, 2)
                End If
            End If

            ' A failed poll changes nothing, so the next loop pass simply retries.
            Exit Function

        End Try

        'meaningless HTML tags etc need to be stripped out,try to narrow it down to just the message
        'Should keep both the HTML version and text version separately

        myHTMLString = System.Text.Encoding.ASCII.GetString(myHTML)

        'Before we try to split the string, check that our message format page 
        'is valid and begins with EMSG:
        If myHTMLString.Length >= 5 AndAlso myHTMLString.Substring(0, 5) = "EMSG:" Then
            ' The control file is split on colons, so field 0 is "EMSG", 1 is the on/off flag, 2
            ' the run mode and 4 the message id; it needs at least five fields, and a colon inside
            ' any field shifts the rest.
            controlArray = myHTMLString.Split(":"c)
        Else
            msg = "Message control file not in correct format!" & vbCrLf
            If logItAll Then
                logIt(msg, 101, 2)
            End If
            Exit Function
        End If

        msgComing = checkForMessage()

        msg = "Checking in. "
        ' Field 4 must be a whole number from 0 to Integer.MaxValue; a control file without one is
        ' not in the correct format either, and the poll ends as above.
        Try
            msgID = CInt(controlArray(4))
        Catch ex As Exception
            msg = "Message control file not in correct format!" & vbCrLf
            If logItAll Then
                logIt(msg, 101, 2)
            End If
            Exit Function
        End Try
        bReadSuccess = regBoss.ReadValue(regBoss.HKeyCurrentUser, myBaseRegKey, "id", bVal)

        If bReadSuccess Then
            msgIDSeen = CInt(bVal)
        Else
            msgIDSeen = 0
        End If


        ' Comparing against the id stored in the registry is what stops a message from showing
        ' again on every poll.
        If msgIDSeen = msgID Then
            'obviously don't want run away message
            'Don't bother getting the secondary message
            'Now we have reached end of processing we can empty it
            myHTMLString = ""
            msgID = 0
            msg = msg & "I've seen this message before!" & vbCrLf
            If logItAll Then
                logIt(msg, 103, 3)
            End If
            msg = ""
        Else
            'We've never seen this one before, we want to act on it
            If msgComing Then
                'We haven't seen this one, hasn't expired, lets check the run mode and the dates
                Dim browser As New frmBrowser

                If getRunMode() = "Y" Then
                    msg = msg & "Displaying emergency message." & vbCrLf
                    browser.ShowDialog()

                    'Safe to write the registry value here
                    regBoss.WriteValue(regBoss.HKeyCurrentUser, myBaseRegKey, "id", msgID)
                End If

                ' Run mode "N" shows the message only when test messages are enabled; with any
                ' other mode no id is stored, so the message is checked again on the next poll.
                If getRunMode() = "N" And displayTestMessages() Then
                    msg = msg & "Displaying test message." & vbCrLf
                    browser.ShowDialog()
                    regBoss.WriteValue(regBoss.HKeyCurrentUser, myBaseRegKey, "id", msgID)
                End If
                browser.Dispose()
            Else
                msg = msg & "Emergency message status is set to disabled." & vbCrLf
            End If

            If logItAll Then
                logIt(msg, 100, 1)
            End If

            'Create a web form, browse to the URL, and keep displaying it until the user clicks the button, when it closes

            'Now we have reached end of processing we can empty it
            myHTMLString = ""
            ' Setting a UInt32 to Nothing gives 0.
            msgID = Nothing
            msg = ""
        End If
    End Function

    Private Function getRunMode() As String

        Return Trim(controlArray(2))

    End Function


    Public Sub logIt(ByVal msg As String, ByVal id As Integer, ByVal cat As Integer, Optional ByVal msg2 As String = "")
        Dim myLogFile As New EventLog
        Dim myEvent As New EventInstance(id, cat)
        Dim returnValue As String() 'package of array

        myLogFile.Source = prgName
        ' Category 2 is written as an Error entry and every other category as Information.
        If cat = 2 Then
            myEvent.EntryType = EventLogEntryType.Error
        Else
            myEvent.EntryType = EventLogEntryType.Information
        End If

        If msg2 <> "" Then
            returnValue = {msg, msg2}
        Else
            returnValue = {msg}
        End If

        EventLog.WriteEvent(prgName, myEvent, returnValue)

        msg = "" 'blank the contents of the message field
        myLogFile.Dispose()
    End Sub

    <STAThread()>
    Public Sub main()
        'log when first started
        Dim msgSleep As String = ""
        Dim sleepMS As UInt32 = 0
        Dim sleepTime As UInt32 = 0


        Dim bVal As Object = New Object

        Dim bReadSuccess As Boolean = False

        bReadSuccess = regBoss.ReadValue(regBoss.HKeyCurrentUser, myBaseRegKey, "logging", bVal)

        If debugMode Then
            MsgBox("Logging option is set to: " & bReadSuccess)
        End If

        If bReadSuccess Then
            logItAll = bVal
        Else
            logItAll = False
        End If


        'Get the sleep value from the registry
        bReadSuccess = regBoss.ReadValue(regBoss.HKeyCurrentUser, myBaseRegKey, "sleep", bVal)

        If debugMode Then
            MsgBox("Sleep time from registry is set to: " & bReadSuccess)
        End If

        If bReadSuccess Then
            ' A non-numeric sleep value throws here, before the polling loop starts.
            sleepTime = CInt(bVal)
        Else
            sleepTime = sleepyTime
        End If

        If debugMode Then
            MsgBox("Sleeping is set to: " & sleepTime)
        End If

        ' Seconds are turned into milliseconds, so the default of 60 gives 60000.
        sleepMS = sleepTime * 1000


        msg = appPath
        msgSleep = CStr(sleepTime)

        If logItAll Then
            logIt(msg, 102, 3, msgSleep)
        End If

        Do

            ' The sleep comes before the first check, so the first poll happens one full interval
            ' after start-up.
            System.Threading.Thread.Sleep(sleepMS) 'Sleep for variable time in ms

            'If we want to automate the process anymore, need no command line argument
            'Hard coded
            doIt()

        Loop

    End Sub
End Module
