' Merges several downloaded XMLTV guides into one file. CONFIG.txt lists "DOWNLOAD=" sources,
' which are fetched as numbered .gz files into a temp folder and unpacked to .xml. Every channel
' element from every file is copied into a new "tv" document, followed by every programme element.
' Optional CHANNELRENAME.txt, CHANNELKEEP.txt and CHANNELREMOVE.txt then rename or drop channels
' and their programmes, and the result is saved to each "SAVETO=" path. Main drives the steps in
' that fixed order and reports each one through WriteLog; any exception skips the remaining steps,
' and Finally deletes the temp folder.
Imports System.xml
Imports System
Imports System.IO
Imports System.Text
Imports System.IO.Directory
Imports microsoft.VisualBasic.fileio
Imports System.IO.Compression
Imports System.Threading
Module Module1
    ''' <summary>
    ''' Ends in a backslash because WriteLog appends "log.txt" to it directly.
    ''' </summary>
    Public LogDirectory As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & My.Application.Info.AssemblyName & "\"
    ''' <summary>
    ''' Ends in a backslash because file names are appended directly. The folder is emptied at
    ''' startup and deleted at exit, so leftover .gz or .xml files from an earlier run are never
    ''' merged.
    ''' </summary>
    Public DownloadToLocation As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\" & My.Application.Info.AssemblyName & "\"
    ''' <summary>
    ''' Set only in the Catch block; Finally reads it to choose between waiting for a key and
    ''' closing on its own.
    ''' </summary>
    Public ErrorHappend As Boolean = False
    <STAThread()> _
    Sub Main()
        Console.Title = My.Application.Info.AssemblyName
        ' A relative path, so it resolves against the current working directory, as do the
        ' CHANNEL*.txt names below.
        Dim ConfigFileLocation As String = "CONFIG.txt"
        Try
            WriteLog(My.Application.Info.AssemblyName & " starting" & vbCrLf)
            WriteLog("Log file is located at: " & LogDirectory & vbCrLf)
            ' REMOVE AND RECREATE DIRECTORY TO DOWNLOAD PROGRAMME INFO FILES TO
            If System.IO.Directory.Exists(DownloadToLocation) Then
                WriteLog("Deleting directory " & DownloadToLocation)
                My.Computer.FileSystem.DeleteDirectory(DownloadToLocation, DeleteDirectoryOption.DeleteAllContents)
                WriteLog("OK")
            End If
            WriteLog("Creating directory " & DownloadToLocation)
            System.IO.Directory.CreateDirectory(DownloadToLocation)
            WriteLog("OK")
            ' DOWNLOAD FILES TO DOWNLOAD DESTINATION FOLDER
            If My.Computer.FileSystem.FileExists(ConfigFileLocation) Then
                Dim counter As Integer = 0
                ' Only the first "|"-separated field of each line is used, so a source containing
                ' "|" would be cut short. Every line needs an "=": IndexOf would otherwise return
                ' -1, Substring(0, -1) would throw, and the whole run would stop.
                Using MyReader As New FileIO.TextFieldParser(ConfigFileLocation, System.Text.ASCIIEncoding.Default)
                    MyReader.SetDelimiters("|")
                    Dim currentRow As String()
                    While Not MyReader.EndOfData
                        currentRow = MyReader.ReadFields()
                        Dim firstcolumn As String = currentRow(0)
                        ' For "DOWNLOAD=abc", IndexOf gives 8, so Type is "DOWNLOAD" and Remove(0,
                        ' 9) leaves "abc".
                        Dim Type As String = firstcolumn.Substring(0, firstcolumn.IndexOf("="))
                        If Type = "DOWNLOAD" Then
                            Dim TypeLocation As String = firstcolumn.Remove(0, Type.Length + 1)
                            WriteLog("Downloading file " & TypeLocation)
                            ' The counter rises for every config row, not just downloads. File
                            ' names are therefore unique, but a SAVETO row between two downloads
                            ' leaves a gap, as in 0.gz then 2.gz.
                            My.Computer.Network.DownloadFile(TypeLocation, DownloadToLocation & counter & ".gz")
                            WriteLog("OK")
                        End If
                        counter += 1
                    End While
                End Using
            End If
            ' DECOMPRESS ALL DOWNLOADED *.gz FILES
            Dim DirInfo As New System.IO.DirectoryInfo(DownloadToLocation)
            ' Each "n.gz" produces "n.xml" beside it. The .gz stays in place, but only *.xml files
            ' are read later.
            For Each fi As IO.FileInfo In DirInfo.GetFiles("*.gz")
                WriteLog("Extracting file " & DownloadToLocation & fi.Name)
                Decompress(fi)
                WriteLog("OK")
            Next
            WriteLog("Creating header of new xmltv file")
            Dim newxml As New XmlDocument
            Dim newxmldeclaration As XmlDeclaration = newxml.CreateXmlDeclaration("1.0", "UTF-8", Nothing)
            newxml.AppendChild(newxmldeclaration)
            ' Gives the output a DOCTYPE naming xmltv.dtd as its system identifier, with no public
            ' identifier.
            Dim newxmldoctype As XmlDocumentType = newxml.CreateDocumentType("tv", Nothing, "xmltv.dtd", Nothing)
            newxml.AppendChild(newxmldoctype)
            Dim newxmltvelement As XmlElement = newxml.CreateElement("tv")
            newxmltvelement.SetAttribute("generator-info-name", My.Application.Info.AssemblyName)
            newxml.AppendChild(newxmltvelement)
            WriteLog("OK")
            ' IMPORT ALL CHANNEL AND BASIC INFO
            Dim DownloadedProgrammeFiles As New System.IO.DirectoryInfo(DownloadToLocation)
            ' The file list is captured once and used for two passes, so every channel element
            ' lands before every programme element in the output.
            Dim ProgrammeFiles() As IO.FileInfo = DownloadedProgrammeFiles.GetFiles("*.xml")
            For Each fi As IO.FileInfo In ProgrammeFiles
                WriteLog("Adding channels from file " & DownloadToLocation & fi.Name)
                ' IMPORT DOWNLOADED XML FILE
                Dim ImportXmlFile As New XmlDocument
                ' With no resolver, Load does not try to fetch the DTD named in a downloaded
                ' file's DOCTYPE.
                ImportXmlFile.XmlResolver = Nothing
                ImportXmlFile.Load(DownloadToLocation & fi.Name)
                Dim tvRoot As XmlNode = newxml.SelectSingleNode("/tv")
                ' There is no duplicate check: a channel id present in two files is appended
                ' twice.
                For Each node As XmlNode In ImportXmlFile.SelectNodes("/tv/channel")
                    tvRoot.AppendChild(newxml.ImportNode(node, True))
                Next
                WriteLog("OK")
            Next
            ' IMPORT ALL PROGRAMME INFO
            For Each fi As IO.FileInfo In ProgrammeFiles
                WriteLog("Adding programme info from file " & DownloadToLocation & fi.Name)
                ' IMPORT DOWNLOADED XML FILE
                Dim ImportXmlFile As New XmlDocument
                ImportXmlFile.XmlResolver = Nothing
                ImportXmlFile.Load(DownloadToLocation & fi.Name)
                Dim tvRoot As XmlNode = newxml.SelectSingleNode("/tv")
                For Each programme As XmlNode In ImportXmlFile.SelectNodes("/tv/programme")
                    tvRoot.AppendChild(newxml.ImportNode(programme, True))
                Next
                WriteLog("OK")
            Next
            ' RENAME CHANNELS
            If My.Computer.FileSystem.FileExists("CHANNELRENAME.txt") Then
                Dim counter As Integer = 0
                ' Each line is "id=new name". A line without "=" has no second field, and
                ' currentRow(1) throws.
                Using MyReader As New FileIO.TextFieldParser("CHANNELRENAME.txt", System.Text.ASCIIEncoding.Default)
                    MyReader.SetDelimiters("=")
                    Dim currentRow As String()
                    While Not MyReader.EndOfData
                        currentRow = MyReader.ReadFields()
                        WriteLog("Renaming channel with ID: " & currentRow(0) & " to " & currentRow(1))
                        ' The id is placed inside single quotes in the XPath. An unknown id
                        ' returns Nothing, and the InsertBefore below then throws and aborts the
                        ' run.
                        Dim channel As XmlNode = newxml.SelectSingleNode("/tv/channel[@id='" & currentRow(0) & "']")
                        Dim newchannelinfo As XmlElement = newxml.CreateElement("display-name")
                        newchannelinfo.InnerText = currentRow(1)
                        ' The new display-name goes in first, and every other child is then
                        ' removed. A channel with two display-names and an icon ends up with only
                        ' the new display-name.
                        channel.InsertBefore(newchannelinfo, channel.FirstChild)
                        While channel.ChildNodes.Count > 1
                            channel.RemoveChild(channel.ChildNodes(1))
                        End While
                        WriteLog("OK")
                        counter += 1
                    End While
                End Using
            End If
            ' Decides whether the removal step reads the generated list in the temp folder or a
            ' CHANNELREMOVE.txt in the working directory.
            Dim UseChannelRemoveList As Boolean = False
            If My.Computer.FileSystem.FileExists("CHANNELKEEP.txt") Then
                WriteLog("Determining wich channels to remove")
                UseChannelRemoveList = True
                Dim chanlist As XmlNodeList = newxml.SelectNodes("/tv/channel")
                ' The keep file is reopened and fully scanned for each channel, comparing only the
                ' text before any "=". The cost is channels × lines.
                For i = 0 To chanlist.Count - 1
                    Dim removechannel As Boolean = True
                    Dim counter As Integer = 0
                    Using MyReader As New FileIO.TextFieldParser("CHANNELKEEP.txt", System.Text.ASCIIEncoding.Default)
                        MyReader.SetDelimiters("=")
                        Dim currentRow As String()
                        While Not MyReader.EndOfData
                            currentRow = MyReader.ReadFields()
                            If chanlist(i).Attributes("id").InnerText = currentRow(0) Then
                                removechannel = False
                            End If
                            counter += 1
                        End While
                    End Using
                    If removechannel Then
                        ' Each call opens in append mode, so ids collect one per line. No trailing
                        ' line break is written when the channel is last in the list.
                        Dim MyWriter As New StreamWriter(DownloadToLocation & "CHANNELREMOVE.txt", True)
                        If i = chanlist.Count - 1 Then
                            MyWriter.Write(chanlist(i).Attributes("id").InnerText)
                        Else
                            MyWriter.Write(chanlist(i).Attributes("id").InnerText & vbCrLf)
                        End If
                        MyWriter.Close()
                    End If
                Next
            End If
            WriteLog("OK")
            ' SET CORRECT CHANNELREMOVE.txt LOCATION
            Dim rfile As String = ""
            ' When CHANNELKEEP.txt exists, a CHANNELREMOVE.txt in the working directory is
            ' ignored.
            If UseChannelRemoveList Then
                rfile = DownloadToLocation & "CHANNELREMOVE.txt"
            Else
                rfile = "CHANNELREMOVE.txt"
            End If
            ' REMOVE CHANNELS AND EPG INFO FROM newxml
            If My.Computer.FileSystem.FileExists(rfile) Then
                Dim counter As Integer = 0
                Using MyReader As New FileIO.TextFieldParser(rfile, System.Text.ASCIIEncoding.Default)
                    MyReader.SetDelimiters("=")
                    Dim currentRow As String()
                    While Not MyReader.EndOfData
                        currentRow = MyReader.ReadFields()
                        WriteLog("Removing channel with ID: " & currentRow(0))
                        ' An id not present in the document gives Nothing, and the RemoveChild
                        ' call throws. A generated list holds a duplicated id once per occurrence,
                        ' so each copy of that channel gets removed.
                        Dim removechan As XmlNode = newxml.SelectSingleNode("/tv/channel[@id='" & currentRow(0) & "']")
                        removechan.ParentNode.RemoveChild(removechan)
                        WriteLog("OK")
                        WriteLog("Removing programme info for channel with ID: " & currentRow(0))
                        Dim programmes As XmlNodeList = newxml.SelectNodes("/tv/programme[@channel='" & currentRow(0) & "']")
                        ' Going from the highest index down means any shift caused by a removal
                        ' can only affect entries already handled.
                        For i = programmes.Count - 1 To 0 Step -1
                            programmes(i).ParentNode.RemoveChild(programmes(i))
                        Next
                        WriteLog("OK")
                        counter += 1
                    End While
                End Using
            End If
            ' WRITE NEW XMLTV FILE
            WriteLog("Finishing creation of xmltv file")
            WriteLog("OK")
            ' CONFIG.txt is read a second time, and DOWNLOAD rows are skipped this time. Every
            ' SAVETO row writes the same finished document, so one run can save several copies.
            If My.Computer.FileSystem.FileExists(ConfigFileLocation) Then
                Dim counter As Integer = 0
                Using MyReader As New FileIO.TextFieldParser(ConfigFileLocation, System.Text.ASCIIEncoding.Default)
                    MyReader.SetDelimiters("|")
                    Dim currentRow As String()
                    While Not MyReader.EndOfData
                        currentRow = MyReader.ReadFields()
                        Dim firstcolumn As String = currentRow(0)
                        Dim Type As String = firstcolumn.Substring(0, firstcolumn.IndexOf("="))
                        If Type = "SAVETO" Then
                            Dim TypeLocation As String = firstcolumn.Remove(0, Type.Length + 1)
                            WriteLog("Saving file " & TypeLocation)
                            newxml.Save(TypeLocation)
                            WriteLog("OK")
                        End If
                        counter += 1
                    End While
                End Using
            End If
        Catch ex As Exception
            ' Reached by any exception above. The message is logged and the flag is set so Finally
            ' keeps the window open.
            Console.Beep()
            WriteLog("ERROR")
            WriteLog(ex.Message & vbCrLf)
            Console.Beep()
            ErrorHappend = True
        Finally
            ' Runs after both success and failure, so downloads and the generated removal list
            ' never persist.
            If System.IO.Directory.Exists(DownloadToLocation) Then
                WriteLog("Deleting directory " & DownloadToLocation)
                My.Computer.FileSystem.DeleteDirectory(DownloadToLocation, DeleteDirectoryOption.DeleteAllContents)
                WriteLog("OK")
            End If
            WriteLog(My.Application.Info.AssemblyName & " closing down")
            WriteLog("-")
            ' On error the console waits for a key so the message can be read; on success it
            ' closes after a 10-second sleep.
            If ErrorHappend Then
                Console.WriteLine(vbCrLf & vbCrLf & "ERROR! COULD NOT COMPLETE SUCCESFUL. CHECK LOG")
                Console.WriteLine("Press any key to close down...")
                Console.ReadKey()
            Else
                Console.WriteLine(vbCrLf & vbCrLf & "OK! COMPLETED SUCCESFUL.")
                Console.WriteLine("Window will close after 10 seconds...")
                Thread.Sleep(10000)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Writes the unpacked data next to the source with ".xml" in place of the extension:
    ''' "C:\t\3.gz" becomes "C:\t\3.xml". In VB, data(4096) holds 4097 bytes. The loop copies chunks
    ''' until Read returns 0 at end of stream, and the nested Using blocks close the GZipStream
    ''' before the file streams.
    ''' </summary>
    Private Sub Decompress(ByVal fi As FileInfo)
        Using InFile As FileStream = fi.OpenRead()
            Dim CurrentFilePath As String = fi.FullName
            Dim OldFilePath As String = CurrentFilePath.Remove(CurrentFilePath.Length - fi.Extension.Length)
            Using ExtractedFile As FileStream = File.Create(OldFilePath & ".xml")
                Using Decompress As New GZipStream(InFile, CompressionMode.Decompress)
                    Dim data(4096) As Byte
                    Dim numBytes As Integer = Decompress.Read(data, 0, data.Length)
                    While numBytes <> 0
                        ExtractedFile.Write(data, 0, numBytes)
                        numBytes = Decompress.Read(data, 0, data.Length)
                    End While
                End Using
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Creates the log folder if needed and reopens log.txt in append mode on every call. The
    ''' markers "-", "OK" and "ERROR" are written without a timestamp. Callers pass most messages
    ''' without a line break, so the following "     OK" or "     ERROR" finishes the same line. "-"
    ''' writes a separator to the file only, never to the console.
    ''' </summary>
    Sub WriteLog(ByVal message As String)
        If Not System.IO.Directory.Exists(LogDirectory) Then System.IO.Directory.CreateDirectory(LogDirectory)
        Dim MyWriter As New StreamWriter(LogDirectory & "log.txt", True)
        If message = "-" Or message = "OK" Or message = "ERROR" Then
            If message = "-" Then MyWriter.Write(vbCrLf & "-----------------------------------------------------------------------------------------------------------" & vbCrLf)
            If message = "OK" Then
                MyWriter.Write("     OK" & vbCrLf)
                Console.Write("     OK" & vbCrLf)
            End If
            If message = "ERROR" Then
                MyWriter.Write("     ERROR" & vbCrLf)
                Console.Write("     ERROR" & vbCrLf)
            End If
        Else
            ' The timestamp format gives, for example, "05-03-2024  14:07:09 - message", with two
            ' spaces between date and time.
            MyWriter.Write(String.Format("{0:dd-MM-yyyy  HH:mm:ss}", DateTime.Now) & " - " & message)
            Console.Write(String.Format("{0:dd-MM-yyyy  HH:mm:ss}", DateTime.Now) & " - " & message)
        End If
        MyWriter.Close()
    End Sub
End Module
