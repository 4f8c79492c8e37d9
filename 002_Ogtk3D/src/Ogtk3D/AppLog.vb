' Appends text lines to a log file in the Windows-1252 encoding, and can clear the file or read it
' back. The folder and file name are shared fields joined by plain string concatenation, so one of
' them must supply the path separator. The folder is resolved lazily on the first write, clear or
' read, unless a caller sets it first through SetLogFile or LogBaseFolder. A step counter lets
' callers record numbered progress markers.
Imports System.Text

Namespace Ogtk3D
    Public Class AppLog
#Region "Static Members"

        ''' <summary>
        ''' Empty means the folder is not yet resolved; the public members check for this and call
        ''' InitializePath.
        ''' </summary>
        Private Shared _logFolderLocation As String = ""

        Private Shared _encoding As Encoding = Encoding.GetEncoding(1252)

        Private Shared _logDefaultFilePath As String = AppLogStrings.LogFilePath
        Private Shared _logStep As Integer = 0
#End Region

#Region "Public Shared Members"

        Public Shared Sub WriteLog(ByVal message As String)

            If _logFolderLocation = "" Then
                InitializePath()
            End If

            ' The file is opened in append mode and disposed after each line, so every message
            ' reaches disk at once and no handle stays open between calls.
            Using objWriter As New System.IO.StreamWriter(_logFolderLocation & _logDefaultFilePath, True, _encoding)
                objWriter.WriteLine(message)
            End Using
        End Sub


        Public Shared Sub Clear()
            If _logFolderLocation = "" Then
                InitializePath()
            End If
            ' Clearing is skipped when no file exists, so Clear never creates an empty log.
            If My.Computer.FileSystem.FileExists(_logFolderLocation & _logDefaultFilePath) Then

                ' Opening with append set to False truncates the file to zero length.
                Using streamWriter As New System.IO.StreamWriter(_logFolderLocation & _logDefaultFilePath, False, _encoding)
                    streamWriter.Write("")
                End Using
            End If
        End Sub


        ''' <summary>
        ''' Governs where to create infile this order:
        ''' 1) If assembly is located in read/write location use that place
        ''' 2) If not use first read write location
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared Sub InitializePath()
            ' If the assembly location cannot be read or its log folder cannot be made, the
            ' application data folder is used. If that also fails, a fixed fallback folder is used.
            Try
                _logFolderLocation = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & AppLogStrings.LogBaseFolder
                My.Computer.FileSystem.CreateDirectory(_logFolderLocation)
            Catch ex As Exception
                Try
                    _logFolderLocation = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & AppLogStrings.LogAppDataFolderName
                    My.Computer.FileSystem.CreateDirectory(_logFolderLocation)
                Catch ex1 As Exception
                    _logFolderLocation = AppLogStrings.TempFolder
                End Try
            End Try

        End Sub

        ''' <summary>
        ''' overrides store file location
        ''' </summary>
        ''' <param name="fileLocation">folder that holds the log file</param>
        Public Shared Sub SetLogFile(ByVal fileLocation As String)
            ' Setting the folder here bypasses InitializePath, so no directory is created for it.
            _logFolderLocation = fileLocation

        End Sub
#End Region

#Region "Properties"


        Public Shared Property LogFileName() As String
            Get
                Return _logDefaultFilePath
            End Get
            Set(ByVal value As String)
                _logDefaultFilePath = value
            End Set
        End Property
        Public Shared Property LogBaseFolder() As String
            Get
                Return _logFolderLocation
            End Get
            Set(ByVal value As String)
                ' Has the same effect as SetLogFile.
                _logFolderLocation = value
            End Set
        End Property

        Public Shared ReadOnly Property FileContents() As String
            Get
                If _logFolderLocation = "" Then
                    InitializePath()
                End If
                Dim strContent As String = ""

                ' Returns an empty string when the file does not exist.
                If My.Computer.FileSystem.FileExists(_logFolderLocation & _logDefaultFilePath) Then
                    Using streamReader As New System.IO.StreamReader(_logFolderLocation & _logDefaultFilePath, _encoding)
                        strContent = streamReader.ReadToEnd()
                    End Using
                End If

                Return strContent
            End Get
        End Property


        Public Shared ReadOnly Property LogStep() As Integer
            Get
                Return _logStep
            End Get
        End Property
        Public Shared Sub WriteIncStep()
            ' Numbering starts at 1 on the first call and is shared by all callers in the process.
            _logStep += 1
            WriteLog(AppLogStrings.logStep & _logStep.ToString())
        End Sub
        Public Shared ReadOnly Property HasLocalLogFile() As Boolean
            Get
                Try
                    ' Does not resolve the folder, so before any other log call the check uses
                    ' only the file name.
                    If My.Computer.FileSystem.FileExists(_logFolderLocation & _logDefaultFilePath) Then

                        Return True
                    Else

                        Return False

                    End If
                Catch
                    Return False
                End Try
            End Get
        End Property
#End Region
    End Class
End Namespace
