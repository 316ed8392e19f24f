' Implements an Exchange transport routing agent that rewrites the root Content-Type of system
' report messages and can copy non-delivery reports to an extra recipient. The factory loads a
' license file and a pipe-separated parameter file from the assembly's folder on its first
' CreateAgent call, and stores the results in shared fields. Each MyAgent instance reads those
' shared fields when a message is submitted. Unlicensed installs process a limited number of
' system messages, and errors are appended to a log file at a fixed path.
Imports System
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Text

Imports Microsoft.Exchange.Data
Imports Microsoft.Exchange.Data.Mime
Imports Microsoft.Exchange.Data.Transport
Imports Microsoft.Exchange.Data.Transport.Routing
Imports Microsoft.Exchange.Data.Transport.Smtp

''' <summary>
''' Factory the transport host asks for agents; all of its configuration lives in Shared fields, so
''' every agent instance sees the same values.
''' </summary>
Friend NotInheritable Class yesndr
    Inherits RoutingAgentFactory

    Public AppPath As String
    ''' <summary>
    ''' Gates the one-time loading of license and parameters, so later CreateAgent calls just return
    ''' new agents.
    ''' </summary>
    Public Shared firsttime As Boolean = True
    ''' <summary>
    ''' Starts at 1, so with a limit of 10 exactly ten unlicensed system messages are handled: the
    ''' counter passes 1 through 10, reaches 11, and the check then rejects every later message.
    ''' </summary>
    Public Shared messagesProcessed As Integer = 1
    Public Shared licensed As Boolean = False
    Public Shared disabled As Boolean = False
    ''' <summary>
    ''' "-1" means no admin copy is sent. CheckParameters sets it from the first field of the
    ''' parameter file, or to "-1" when that field is empty or the file can't be read.
    ''' </summary>
    Public Shared emailadmin As String = "-1"
    ''' <summary>
    ''' The True default only survives if reading the parameter file throws. With a missing file or
    ''' any field other than "1", CheckParameters sets it to False.
    ''' </summary>
    Public Shared changeNDR As Boolean = True
    Public Shared changeIPNRN As Boolean = False
    Public Shared changeRelayedDR As Boolean = False
    Public Shared changeDR As Boolean = False
    Public Shared keepOriginal As Boolean = False

    ''' <summary>
    ''' Loads the license before the parameters. Both helpers derive the folder from the assembly
    ''' location themselves, so neither depends on the other's AppPath.
    ''' </summary>
    Public Overrides Function CreateAgent(ByVal server As SmtpServer) As RoutingAgent
        If firsttime = True Then
            CheckLicense()
            CheckParameters()
            firsttime = False
        End If

        CreateAgent = New MyAgent()
    End Function

    ''' <summary>
    ''' Parses "admin|NDR|IPNRN|RelayedDR|DR|KEEP" from yesndrparams.bod in the assembly folder. For
    ''' example "a|1|0|0|0|1" gives emailadmin "a", changeNDR True, keepOriginal True and the other
    ''' flags False.
    ''' </summary>
    Sub CheckParameters()
        Dim paramtext As String = ""
        Dim tLen, i, tApp As Integer
        Dim paramfile As String
        Dim file_handler As StreamReader
        Dim txtNDR As String = ""
        Dim txtIPNRN As String = ""
        Dim txtRelayedDR As String = ""
        Dim txtDR As String = ""
        Dim txtKEEP As String = ""
        AppPath = Reflection.Assembly.GetExecutingAssembly.Location
        tLen = 0
        i = 1
        tApp = 0
        ' Cleared so the first field loop can build the address by appending characters.
        emailadmin = ""
        ' Counts characters after the last directory separator of the assembly path. For
        ' "/dir/a.dll" (length 10) the loop stops with tApp = 5.
        Do Until (Mid(AppPath, Len(AppPath) - tLen, 1) = IO.Path.DirectorySeparatorChar)
            tApp = tApp + 1
            tLen = tLen + 1
        Loop

        ' Drops the last separator and the file name: Remove(10 - 5 - 1, 6) on "/dir/a.dll"
        ' leaves "/dir".
        AppPath = AppPath.Remove((Len(AppPath) - tApp) - 1, tApp + 1)
        paramfile = AppPath & IO.Path.DirectorySeparatorChar & "yesndrparams.bod"
        Try
            If IO.File.Exists(paramfile) = True Then
                file_handler = New StreamReader(paramfile)
                ' Trailing CR and LF are removed so a final newline doesn't join the last field;
                ' otherwise "1" followed by a newline would not equal "1".
                paramtext = file_handler.ReadToEnd().TrimEnd(ControlChars.Cr, ControlChars.Lf)
                file_handler.Close()
                i = 1
                ' Mid returns an empty string past the end rather than failing, so the length test
                ' ends the loop on a file with fewer fields. Both sides of Or are always
                ' evaluated.
                Do Until Mid(paramtext, i, 1) = "|" Or i > Len(paramtext)
                    emailadmin = emailadmin & Mid(paramtext, i, 1)
                    i = i + 1
                Loop
                If emailadmin = "" Then
                    emailadmin = "-1"
                End If
                ' Skips the pipe. If fields are missing, i is already past the end, so each later
                ' loop exits at once and leaves its field empty.
                i = i + 1
                'txtNDR
                Do Until Mid(paramtext, i, 1) = "|" Or i > Len(paramtext)
                    txtNDR = txtNDR & Mid(paramtext, i, 1)
                    i = i + 1
                Loop
                i = i + 1
                'txtIPNRN
                Do Until Mid(paramtext, i, 1) = "|" Or i > Len(paramtext)
                    txtIPNRN = txtIPNRN & Mid(paramtext, i, 1)
                    i = i + 1
                Loop
                i = i + 1
                'txtRelayedDR
                Do Until Mid(paramtext, i, 1) = "|" Or i > Len(paramtext)
                    txtRelayedDR = txtRelayedDR & Mid(paramtext, i, 1)
                    i = i + 1
                Loop
                i = i + 1
                'txtDR
                Do Until Mid(paramtext, i, 1) = "|" Or i > Len(paramtext)
                    txtDR = txtDR & Mid(paramtext, i, 1)
                    i = i + 1
                Loop
                i = i + 1
                'txtKEEP
                Do Until Mid(paramtext, i, 1) = "|" Or i > Len(paramtext)
                    txtKEEP = txtKEEP & Mid(paramtext, i, 1)
                    i = i + 1
                Loop
                i = i + 1
            Else
                emailadmin = "-1"
            End If
            ' Only the exact text "1" turns a flag on. An empty field, any other text, or a
            ' missing file (all fields still "") turns it off.
            If txtNDR = "1" Then
                changeNDR = True
            Else
                changeNDR = False
            End If
            If txtIPNRN = "1" Then
                changeIPNRN = True
            Else
                changeIPNRN = False
            End If
            If txtRelayedDR = "1" Then
                changeRelayedDR = True
            Else
                changeRelayedDR = False
            End If
            If txtDR = "1" Then
                changeDR = True
            Else
                changeDR = False
            End If
            If txtKEEP = "1" Then
                keepOriginal = True
            Else
                keepOriginal = False
            End If
        Catch ex As Exception
            ' An exception skips the flag assignments above, so the flags keep their field
            ' initializer values.
            emailadmin = "-1"
            firsttime = False
        End Try
        firsttime = False
    End Sub

    ''' <summary>
    ''' Appends a three-line entry (message, local time, separator) to the log. The first open with
    ''' OpenOrCreate only makes sure the file exists before the append.
    ''' </summary>
    Sub WriteToErrorLog(ByVal msg As String)
        If Not IO.Directory.Exists("c:\agent\logs\") Then
            IO.Directory.CreateDirectory("c:\agent\logs\")
        End If
        Dim fileStream As FileStream = New FileStream("c:\agent\logs\errlog.txt", FileMode.OpenOrCreate, FileAccess.ReadWrite)
        Dim streamWriter As StreamWriter = New StreamWriter(fileStream)
        streamWriter.Close()
        fileStream.Close()
        Dim fileStream2 As FileStream = New FileStream("c:\agent\logs\errlog.txt", FileMode.Append, FileAccess.Write)
        Dim streamWriter2 As StreamWriter = New StreamWriter(fileStream2)
        streamWriter2.Write("NewLog: " + msg + vbCrLf)
        streamWriter2.Write("Date/Time: " + DateTime.Now.ToString() + vbCrLf)
        streamWriter2.Write("================================================" + vbCrLf)
        streamWriter2.Close()
        fileStream2.Close()
    End Sub
    ''' <summary>
    ''' Sets licensed from yesndrlicense.lic in the assembly folder. A missing file, a failed check
    ''' or any read error all leave it False.
    ''' </summary>
    Sub CheckLicense()
        Dim tLen, tApp As Integer
        Dim licfilelocation As String
        Dim license As String
        Dim file_handler As StreamReader
        AppPath = System.Reflection.Assembly.GetExecutingAssembly.Location
        tLen = 0
        tApp = 0

        Do Until (Mid(AppPath, Len(AppPath) - tLen, 1) = IO.Path.DirectorySeparatorChar)
            tApp = tApp + 1
            tLen = tLen + 1
        Loop
        AppPath = AppPath.Remove((Len(AppPath) - tApp) - 1, tApp + 1)
        licfilelocation = AppPath & IO.Path.DirectorySeparatorChar & "yesndrlicense.lic"
        Try
            If File.Exists(licfilelocation) = True Then
                file_handler = New StreamReader(licfilelocation)
                license = file_handler.ReadToEnd()
                file_handler.Close()
                ' CheckLicenseFile opens the file again by path and validates that text, not the
                ' string read here.
                If CheckLicenseFile(licfilelocation, license) = True Then
                    licensed = True
                Else
                    licensed = False
                End If
            Else
                licensed = False
            End If
        Catch ex As Exception
            licensed = False
            firsttime = False
        End Try
        firsttime = False
    End Sub

    ''' <summary>
    ''' Returns False unless the file is at most 104857600 bytes (100 × 1024 × 1024) and its content
    ''' passes ChecklicenseKey.
    ''' </summary>
    Function CheckLicenseFile(ByVal FullPath As String, ByVal inlicense As String) As Boolean
        CheckLicenseFile = False
        Dim file_handler As StreamReader = Nothing
        Try
            Dim license As String
            Dim fi As FileInfo
            Dim fsize As Long
            fi = New FileInfo(FullPath)
            fsize = fi.Length
            If fsize > 104857600 Then
                Exit Function
            End If
            file_handler = New StreamReader(FullPath)
            license = file_handler.ReadToEnd()
            file_handler.Close()
            If ChecklicenseKey(license) = True Then
                CheckLicenseFile = True
            Else
                CheckLicenseFile = False
            End If
        Catch ex As Exception
            file_handler.Close()
        End Try
    End Function

    ''' <summary>
    ''' Takes eight single characters from the embedded reference string at positions 1, 4, 5, 2, 6,
    ''' 8, 3 and 9. It then tries six position patterns on the input and returns True as soon as one
    ''' pattern matches all eight. Positions past the input's end yield "", which never equals a
    ''' reference character, so inputs shorter than 16 characters fail every pattern that reaches
    ''' beyond them.
    ''' </summary>
    Function ChecklicenseKey(ByVal inlicense As String) As Boolean
        ChecklicenseKey = False
        Dim o1 As String
        Dim o2 As String
        Dim o3 As String
        Dim o4 As String
        Dim o5 As String
        Dim o6 As String
        Dim o7 As String
        Dim o8 As String
        Dim license As String = "D2BZQN1SUKTBSCJZHDVT+A=="
        o1 = Mid(license, 1, 1)
        o2 = Mid(license, 4, 1)
        o3 = Mid(license, 5, 1)
        o4 = Mid(license, 2, 1)
        o5 = Mid(license, 6, 1)
        o6 = Mid(license, 8, 1)
        o7 = Mid(license, 3, 1)
        o8 = Mid(license, 9, 1)
        Dim nl1, nl2, nl3, nl4, nl5, nl6, nl7, nl8 As String

        nl1 = ""
        nl2 = ""
        nl3 = ""
        nl4 = ""
        nl5 = ""
        nl6 = ""
        nl7 = ""
        nl8 = ""

        ' First pattern: input positions 2, 6, 9, 13, 5, 16, 11 and 8 are compared in order with
        ' reference characters o1 through o8.
        nl1 = Mid(inlicense, 2, 1)
        nl2 = Mid(inlicense, 6, 1)
        nl3 = Mid(inlicense, 9, 1)
        nl4 = Mid(inlicense, 13, 1)
        nl5 = Mid(inlicense, 5, 1)
        nl6 = Mid(inlicense, 16, 1)
        nl7 = Mid(inlicense, 11, 1)
        nl8 = Mid(inlicense, 8, 1)

        If o1 = nl1 And o2 = nl2 And o3 = nl3 And o4 = nl4 And o5 = nl5 And o6 = nl6 And o7 = nl7 And o8 = nl8 Then
            ChecklicenseKey = True
            Exit Function
        End If
        ' Second pattern, with input positions 6, 10, 8, 15, 16, 3, 9 and 4.
        nl1 = Mid(inlicense, 6, 1)
        nl2 = Mid(inlicense, 10, 1)
        nl3 = Mid(inlicense, 8, 1)
        nl4 = Mid(inlicense, 15, 1)
        nl5 = Mid(inlicense, 16, 1)
        nl6 = Mid(inlicense, 3, 1)
        nl7 = Mid(inlicense, 9, 1)
        nl8 = Mid(inlicense, 4, 1)
        If o1 = nl1 And o2 = nl2 And o3 = nl3 And o4 = nl4 And o5 = nl5 And o6 = nl6 And o7 = nl7 And o8 = nl8 Then
            ChecklicenseKey = True
            Exit Function
        End If
        ' Third pattern, with input positions 1, 8, 10, 5, 14, 15, 16 and 7.
        nl1 = Mid(inlicense, 1, 1)
        nl2 = Mid(inlicense, 8, 1)
        nl3 = Mid(inlicense, 10, 1)
        nl4 = Mid(inlicense, 5, 1)
        nl5 = Mid(inlicense, 14, 1)
        nl6 = Mid(inlicense, 15, 1)
        nl7 = Mid(inlicense, 16, 1)
        nl8 = Mid(inlicense, 7, 1)
        If o1 = nl1 And o2 = nl2 And o3 = nl3 And o4 = nl4 And o5 = nl5 And o6 = nl6 And o7 = nl7 And o8 = nl8 Then
            ChecklicenseKey = True
            Exit Function
        End If
        ' Fourth pattern, with input positions 1, 2, 3, 4, 16, 13, 10 and 12.
        nl1 = Mid(inlicense, 1, 1)
        nl2 = Mid(inlicense, 2, 1)
        nl3 = Mid(inlicense, 3, 1)
        nl4 = Mid(inlicense, 4, 1)
        nl5 = Mid(inlicense, 16, 1)
        nl6 = Mid(inlicense, 13, 1)
        nl7 = Mid(inlicense, 10, 1)
        nl8 = Mid(inlicense, 12, 1)
        If o1 = nl1 And o2 = nl2 And o3 = nl3 And o4 = nl4 And o5 = nl5 And o6 = nl6 And o7 = nl7 And o8 = nl8 Then
            ChecklicenseKey = True
            Exit Function
        End If
        ' Fifth pattern, with input positions 3, 9, 4, 10, 15, 13, 11 and 16.
        nl1 = Mid(inlicense, 3, 1)
        nl2 = Mid(inlicense, 9, 1)
        nl3 = Mid(inlicense, 4, 1)
        nl4 = Mid(inlicense, 10, 1)
        nl5 = Mid(inlicense, 15, 1)
        nl6 = Mid(inlicense, 13, 1)
        nl7 = Mid(inlicense, 11, 1)
        nl8 = Mid(inlicense, 16, 1)
        If o1 = nl1 And o2 = nl2 And o3 = nl3 And o4 = nl4 And o5 = nl5 And o6 = nl6 And o7 = nl7 And o8 = nl8 Then
            ChecklicenseKey = True
            Exit Function
        End If
        ' Sixth and last pattern. If it also fails, the function keeps the False set at its start.
        nl1 = Mid(inlicense, 2, 1)
        nl2 = Mid(inlicense, 4, 1)
        nl3 = Mid(inlicense, 6, 1)
        nl4 = Mid(inlicense, 8, 1)
        nl5 = Mid(inlicense, 9, 1)
        nl6 = Mid(inlicense, 10, 1)
        nl7 = Mid(inlicense, 11, 1)
        nl8 = Mid(inlicense, 13, 1)

        If o1 = nl1 And o2 = nl2 And o3 = nl3 And o4 = nl4 And o5 = nl5 And o6 = nl6 And o7 = nl7 And o8 = nl8 Then
            ChecklicenseKey = True
            Exit Function
        End If

    End Function

End Class
''' <summary>
''' Routing agent that changes submitted system reports according to the factory's shared settings.
''' </summary>
Public Class MyAgent
    Inherits RoutingAgent

    ''' <summary>
    ''' Trial limit, compared against yesndr.messagesProcessed.
    ''' </summary>
    Const messageCountrToStop As Integer = 10

    ''' <summary>
    ''' Runs once for each submitted message. Non-system messages pass through untouched.
    ''' </summary>
    Private Sub MySubmittedMessageHandler(ByVal source As SubmittedMessageEventSource, ByVal e As QueuedMessageEventArgs) Handles MyBase.OnSubmittedMessage
        ' These reads and the header objects below sit outside the Try, so a failure here isn't
        ' written to the error log.
        Dim document As MimeDocument = e.MailItem.Message.MimeDocument
        Dim nodeList As HeaderList = document.RootPart.Headers
        Dim oldContentType As MimeNode = nodeList.FindFirst("Content-Type")
        Dim NewContentType As New ContentTypeHeader
        NewContentType.Value = "multipart/alternative"
        Dim NewMixedContentType As New ContentTypeHeader
        NewMixedContentType.Value = "multipart/mixed"


        ' Any exception is written to the error log, and the message stays as it stood at that
        ' point, with any recipient or header change already made.
        Try

            If e.MailItem.Message.IsSystemMessage = True Then

                ' The counter is checked before it is incremented. The call that moves it from 10
                ' to 11 is still processed, and every call after it exits here.
                If yesndr.licensed = False Then
                    If yesndr.messagesProcessed > messageCountrToStop Then
                        Exit Sub
                    End If
                    yesndr.messagesProcessed = yesndr.messagesProcessed + 1
                End If
                ' IsDBNull is True only for DBNull.Value, so this branch is entered whether or not
                ' FindFirst found a Content-Type header.
                If Not IsDBNull(oldContentType) Then

                    ' The admin copy depends only on the message class and a configured address,
                    ' not on changeNDR. It is added before any header change, so a later failure
                    ' still keeps the extra recipient.
                    If e.MailItem.Message.MapiMessageClass = "Report.IPM.Note.NDR" AndAlso yesndr.emailadmin <> "-1" Then
                        e.MailItem.Recipients.Add(New RoutingAddress(yesndr.emailadmin))
                    End If

                    ' Only NDRs can use multipart/mixed, chosen by keepOriginal; the other report
                    ' classes below always get multipart/alternative. A message has one class, so
                    ' at most one of these replacements runs.
                    If e.MailItem.Message.MapiMessageClass = "Report.IPM.Note.NDR" And yesndr.changeNDR = True Then
                        If yesndr.keepOriginal = True Then
                            nodeList.ReplaceChild(NewMixedContentType, oldContentType)
                        Else
                            nodeList.ReplaceChild(NewContentType, oldContentType)
                        End If
                    End If
                    ' Applies to read and non-read notifications when changeIPNRN is set.
                    If e.MailItem.Message.MapiMessageClass = "Report.IPM.Note.IPNRN" And yesndr.changeIPNRN = True Then
                        nodeList.ReplaceChild(NewContentType, oldContentType)
                    End If
                    ' Applies to relayed delivery reports when changeRelayedDR is set.
                    If e.MailItem.Message.MapiMessageClass = "Report.IPM.Note.Relayed.DR" And yesndr.changeRelayedDR = True Then
                        nodeList.ReplaceChild(NewContentType, oldContentType)
                    End If
                    ' Applies to plain delivery reports when changeDR is set.
                    If e.MailItem.Message.MapiMessageClass = "Report.IPM.Note.DR" And yesndr.changeDR = True Then
                        nodeList.ReplaceChild(NewContentType, oldContentType)
                    End If
                End If


            End If

        Catch ex As Exception
            ' Logs only the exception text. The message continues through transport with whatever
            ' changes were made before the failure.
            WriteToErrorLog(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Same three-line append as the factory's logger, writing to the same file.
    ''' </summary>
    Sub WriteToErrorLog(ByVal msg As String)

        If Not IO.Directory.Exists("c:\agent\logs\") Then
            IO.Directory.CreateDirectory("c:\agent\logs\")
        End If
        Dim fileStream As FileStream = New FileStream("c:\agent\logs\errlog.txt", FileMode.OpenOrCreate, FileAccess.ReadWrite)
        Dim streamWriter As StreamWriter = New StreamWriter(fileStream)
        streamWriter.Close()
        fileStream.Close()
        Dim fileStream2 As FileStream = New FileStream("c:\agent\logs\errlog.txt", FileMode.Append, FileAccess.Write)
        Dim streamWriter2 As StreamWriter = New StreamWriter(fileStream2)
        streamWriter2.Write("NewLog: " + msg + vbCrLf)
        streamWriter2.Write("Date/Time: " + DateTime.Now.ToString() + vbCrLf)
        streamWriter2.Write("================================================" + vbCrLf)
        streamWriter2.Close()
        fileStream2.Close()
    End Sub

End Class
