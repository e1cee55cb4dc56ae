' Writes timestamped debug lines to one file chosen through shared state, and writes nothing until
' DebugEnabled is True and LogPath is non-empty. WriteDebugEntry creates the log directory when it
' is missing, then appends one tab-separated line of time, current thread name and trimmed
' message. Either step failing is rethrown as an ApplicationException carrying the path and the
' original message.
Option Strict On
Option Explicit On

Imports System.IO

''' <summary>
''' A primitive static logging class. Used to write debug reports.
''' </summary>
Public Class Log
	Private Shared _DebugEnabled As Boolean
	Private Shared _Lock As New Object
	Private Shared _LogPath As String = String.Empty

#Region " Constructors "
	Public Sub New()

	End Sub

#End Region

#Region " Public Properties "
	Public Shared Property LogPath() As String
		Get
			Return _LogPath
		End Get
		Set(ByVal Value As String)
			_LogPath = Value
		End Set
	End Property

	Public Shared Property DebugEnabled() As Boolean
		Get
			Return _DebugEnabled
		End Get
		Set(ByVal Value As Boolean)
			_DebugEnabled = Value
		End Set
	End Property
#End Region

#Region " Public Methods "
	<DebuggerStepThrough()>
	Public Shared Sub WriteDebugEntry(ByVal Message As String)
		If _DebugEnabled AndAlso (Not String.IsNullOrEmpty(_LogPath)) Then
			' The shared lock stops appends from parallel threads from interleaving in the file.
			SyncLock _Lock
				Dim oLogDirectoryPath As String = Path.GetDirectoryName(_LogPath)
				If Not Directory.Exists(oLogDirectoryPath) Then
					Try
						Directory.CreateDirectory(oLogDirectoryPath)
					Catch ex As Exception
						Throw New ApplicationException("Error writing to debug log file, target directory (" & oLogDirectoryPath & ") could not be created due to the following error: " & ex.Message)
					End Try
				End If
				Try
					My.Computer.FileSystem.WriteAllText(_LogPath, Now.ToString & " " & vbTab & Threading.Thread.CurrentThread.Name & " " & vbTab & Message.Trim & vbNewLine, True)
				Catch ex As Exception
					Throw New ApplicationException("Error writing to debug log file (" & _LogPath & ") : " & ex.Message)
				End Try
			End SyncLock
		End If
	End Sub
#End Region

End Class
