' Compares two permission reports and raises ChangeFound for every difference it finds. Unless
' ChangesOnly is set, it also raises ChangeFound for every unchanged item. Start pairs the roots
' of the two reports by full path. The recursive Compare then walks their children: it matches
' initial children against later ones, recursing into paired directories, and afterwards checks
' the later children for entries that the initial side lacks. A timer created in the constructor
' raises ProgressChanged every 200 ms with the shared _LastDirectory, which the walk keeps
' updating. Cancel, or the end of Start, disposes that timer.
Imports System.Threading
Imports System.Collections.ObjectModel

Public Class ReportComparer
	Public Event ChangeFound(ByVal Change As ComparisonResultItem)
	Public Event ProgressChanged(ByVal Details As String)

	''' <summary>
	''' Shared by every instance; Compare writes it on the walking thread and the timer callback
	''' reads it on a thread-pool thread.
	''' </summary>
	Private Shared _LastDirectory As String = String.Empty
	''' <summary>
	''' Compare polls this flag between children; once it is true the walk returns at the next check
	''' without raising further events.
	''' </summary>
	Public Property Cancelled As Boolean
	Private _Timer As Timer

	Public Sub New()
		' Set initial timer wait - normally it would be triggered by a Windows form but this is not applicable here
		_Timer = New Timer(New TimerCallback(AddressOf Timer_Tick), Nothing, 0, 200)
	End Sub

	Public Sub Cancel()
		' The guard makes repeated calls do nothing; setting the flag stops the walk, and
		' disposing the timer stops progress ticks.
		If Not Me.Cancelled Then
			Me.Cancelled = True
			If _Timer IsNot Nothing Then
				_Timer.Dispose()
			End If
		End If
	End Sub

	''' <summary>
	''' Removes the "\\server\" prefix so the same share on different servers compares equal, e.g.
	''' "\\srvA\share\dir" gives "share\dir"; blank or non-UNC paths come back unchanged.
	''' </summary>
	Private Function StripServerNameFromUncPath(ByVal OriginalPath As String) As String
		If Not String.IsNullOrWhiteSpace(OriginalPath) AndAlso OriginalPath.StartsWith("\\") Then
			Dim UncDelimiter As Integer = -1
			' The search starts at index 2, past the leading "\\", so the first backslash found
			' marks the end of the server name.
			For i As Integer = 2 To OriginalPath.Length - 1
				If OriginalPath(i) = "\" Then
					UncDelimiter = i
					Exit For
				End If
			Next
			' A found delimiter is always at least 2, so this branch fails only when nothing
			' follows the server name, e.g. "\\srvA" throws.
			If UncDelimiter > 1 Then
				Return OriginalPath.Substring(UncDelimiter + 1)
			Else
				Throw New ApplicationException("UNC path was in unexpcted format: no server name found in UNC path")
			End If
		Else
			Return OriginalPath
		End If
	End Function

	Public Sub Start(ByVal InitialReportRootList As ObservableCollection(Of PermissionsTreeNode), ByVal LaterReportRootList As ObservableCollection(Of PermissionsTreeNode), ByVal ChangesOnly As Boolean, ByVal CompareByAccountName As Boolean, ByVal CompareGroupMembers As Boolean, ByVal IgnoreServerNameInUncPath As Boolean)
		' Clears the cancel flag and the progress path left by any previous run.
		Me.Cancelled = False
		_LastDirectory = String.Empty
		Try

			' Each initial root is paired with the first later root whose path matches
			' case-insensitively, after optional server stripping; later roots with no initial
			' counterpart are never reported.
			For Each Initial In InitialReportRootList
				Dim Found As Boolean = False
				For Each Later In LaterReportRootList
					If String.Equals(If(IgnoreServerNameInUncPath, StripServerNameFromUncPath(Initial.FullPath), Initial.FullPath), If(IgnoreServerNameInUncPath, StripServerNameFromUncPath(Later.FullPath), Later.FullPath), StringComparison.CurrentCultureIgnoreCase) Then
						Found = True
						Dim InheritanceChanged As Boolean = False

						' Only a switch between DirectoryNotInheriting and DirectoryComplete
						' counts as an inheritance change; any other type pairing falls through to
						' DirectoryNoChange when ChangesOnly is off.
						If Initial.Type = PermissionsTreeNode.PermissionsTreeNodeType.DirectoryNotInheriting Then
							If Later.Type = PermissionsTreeNode.PermissionsTreeNodeType.DirectoryComplete Then
								InheritanceChanged = True
								OnChangeFound(ComparisonResultItem.ChangeType.NowInheriting, Initial.FullPath, "Directory only inherits permissions in more recent report")
							End If
						ElseIf Initial.Type = PermissionsTreeNode.PermissionsTreeNodeType.DirectoryComplete Then
							If Later.Type = PermissionsTreeNode.PermissionsTreeNodeType.DirectoryNotInheriting Then
								InheritanceChanged = True
								OnChangeFound(ComparisonResultItem.ChangeType.NoLongerInheriting, Initial.FullPath, "Directory only inherits permissions in initial report")
							End If
						End If

						If Not InheritanceChanged Then
							If Not ChangesOnly Then
								OnChangeFound(ComparisonResultItem.ChangeType.DirectoryNoChange, Initial.FullPath, "Directory exists in both reports and inheritence settings have not changed")
							End If
						End If
						' Children are compared whether or not inheritance changed.
						Compare(Initial, Later, ChangesOnly, CompareByAccountName, CompareGroupMembers)
						Exit For
					End If
				Next
				If Not Found Then
					OnChangeFound(ComparisonResultItem.ChangeType.RootDirectoryMissing, Initial.FullPath, "This root directory was not found in the more recent report")
				End If
			Next

		Finally
			' Runs whether the walk finishes, is cancelled or throws, so progress ticks always
			' stop; Timer.Dispose may be called again after Cancel without effect.
			_Timer.Dispose()
		End Try
	End Sub

	''' <summary>
	''' Compares one directory pair recursively. If either side is an error node, the pair is
	''' skipped entirely (owner and children included) and no event is raised.
	''' </summary>
	Private Sub Compare(ByVal Initial As PermissionsTreeNode, ByVal Later As PermissionsTreeNode, ByVal ChangesOnly As Boolean, ByVal CompareByAccountName As Boolean, ByVal CompareGroupMembers As Boolean)
		If Initial.Type <> PermissionsTreeNode.PermissionsTreeNodeType.DirectoryError AndAlso
			Initial.Type <> PermissionsTreeNode.PermissionsTreeNodeType.ErrorInformation AndAlso
			Later.Type <> PermissionsTreeNode.PermissionsTreeNodeType.DirectoryError AndAlso
			Later.Type <> PermissionsTreeNode.PermissionsTreeNodeType.ErrorInformation Then
			If Me.Cancelled Then
				Exit Sub
			Else
				_LastDirectory = Initial.FullPath
			End If

			' Owners compare case-insensitively, and Nothing on both sides counts as equal.
			If Not String.Equals(Initial.Owner, Later.Owner, StringComparison.CurrentCultureIgnoreCase) Then
				OnChangeFound(ComparisonResultItem.ChangeType.OwnerChanged, Initial.FullPath, "Owner changed from " & Initial.Owner & " to " & Later.Owner)
			End If


			' Check for missing/amended intial report entries
			If Initial.Children IsNot Nothing Then
				For Each Node In Initial.Children
					If Me.Cancelled Then
						Exit Sub
					End If
					' An entry matches only when the principal (by name or SID, per
					' CompareByAccountName), allow/deny, apply-to, permissions and inherited flag
					' all agree. A single differing field therefore shows up as a
					' DeletedPermission here plus a NewPermission in the second pass, not as an
					' amendment.
					If Node.IsPermissionsNode Then
						Dim PermissionsEntryFound As Boolean = False
						If Later.Children IsNot Nothing Then
							For Each Matching In Later.Children
								If CompareByAccountName Then
									' IsPermissionsNode is tested first so that AndAlso never
									' reads Principal on a directory child.
									If Matching.IsPermissionsNode AndAlso String.Equals(Matching.Principal.PrincipalName, Node.Principal.PrincipalName, StringComparison.CurrentCultureIgnoreCase) AndAlso
									Node.AllowOrDeny = Matching.AllowOrDeny AndAlso
									Node.ApplyTo = Matching.ApplyTo AndAlso
									Node.Permissions = Matching.Permissions AndAlso
									Node.IsInherited = Matching.IsInherited Then
										PermissionsEntryFound = True
										Exit For
									End If
								Else
									If Matching.IsPermissionsNode AndAlso String.Equals(Matching.Principal.Sid, Node.Principal.Sid, StringComparison.CurrentCultureIgnoreCase) AndAlso
									Node.AllowOrDeny = Matching.AllowOrDeny AndAlso
									Node.ApplyTo = Matching.ApplyTo AndAlso
									Node.Permissions = Matching.Permissions AndAlso
									Node.IsInherited = Matching.IsInherited Then
										PermissionsEntryFound = True
										Exit For
									End If
								End If
							Next
						End If

						If PermissionsEntryFound Then
							If Not ChangesOnly Then
								OnChangeFound(ComparisonResultItem.ChangeType.PermissionNoChange, Node.FullPath, "Permission entry is identical in both reports: " & Node.DisplayText & " - " & Node.AllowOrDenyDescription & " - " & Node.SimplePermissionsDescription)
							End If
						Else
							OnChangeFound(ComparisonResultItem.ChangeType.DeletedPermission, Node.FullPath, "Permission entry only exists in initial report: " & Node.DisplayText & " - " & Node.AllowOrDenyDescription & " - " & Node.SimplePermissionsDescription & " - " & Node.ApplyToDisplayText)
						End If
					Else
						' Directories pair by DisplayText, and the first match wins.
						' InheritanceUnchanged is set only when both sides have the same
						' inheritance type.
						Dim Partner As PermissionsTreeNode = Nothing
						Dim InheritanceUnchanged As Boolean = False

						If Later.Children IsNot Nothing Then
							For Each Matching In Later.Children
								If Me.Cancelled Then
									Exit Sub
								End If
								If Not Matching.IsPermissionsNode AndAlso String.Equals(Matching.DisplayText, Node.DisplayText, StringComparison.CurrentCultureIgnoreCase) Then
									Partner = Matching
									' If the names match but the types form no recognised switch,
									' e.g. one side is DirectoryError, the partner is kept with no
									' inheritance event, and the recursive Compare then skips it
									' because of its error check.
									If Node.Type = PermissionsTreeNode.PermissionsTreeNodeType.DirectoryComplete Then
										If Matching.Type = PermissionsTreeNode.PermissionsTreeNodeType.DirectoryComplete Then
											InheritanceUnchanged = True
											Exit For
										ElseIf Matching.Type = PermissionsTreeNode.PermissionsTreeNodeType.DirectoryNotInheriting Then
											OnChangeFound(ComparisonResultItem.ChangeType.NoLongerInheriting, Node.FullPath, "Directory only inherits permissions in initial report")
											Exit For
										Else
											Exit For
										End If
									ElseIf Node.Type = PermissionsTreeNode.PermissionsTreeNodeType.DirectoryNotInheriting Then
										If Matching.Type = PermissionsTreeNode.PermissionsTreeNodeType.DirectoryNotInheriting Then
											InheritanceUnchanged = True
											Exit For
										ElseIf Matching.Type = PermissionsTreeNode.PermissionsTreeNodeType.DirectoryComplete Then
											OnChangeFound(ComparisonResultItem.ChangeType.NowInheriting, Node.FullPath, "Directory only inherits permissions in more recent report")
											Exit For
										Else
											Exit For
										End If
									Else
										Exit For
									End If
								End If
							Next
						End If

						' DirectoryNoChange is raised only when inheritance matched, but recursion
						' happens for any partner.
						If Partner IsNot Nothing Then
							If Not ChangesOnly Then
								If InheritanceUnchanged Then
									OnChangeFound(ComparisonResultItem.ChangeType.DirectoryNoChange, Node.FullPath, "Directory exists in both reports and inheritence settings have not changed")
								End If
							End If
							Compare(Node, Partner, ChangesOnly, CompareByAccountName, CompareGroupMembers)
						Else
							OnChangeFound(ComparisonResultItem.ChangeType.DeletedDirectory, Node.FullPath, "Directory does not exist in more recent report")
						End If
					End If
				Next
			End If

			' Check for unmatched report entries in later report
			If Later.Children IsNot Nothing Then
				' This second pass only reports additions; entries already matched in the first
				' pass raise nothing here.
				For Each Node In Later.Children
					If Me.Cancelled Then
						Exit Sub
					Else
						' Set for permission entries too, so a progress tick may show a permission
						' node's path.
						_LastDirectory = Node.FullPath
					End If
					Dim PermissionsEntryFound As Boolean = False
					If Node.IsPermissionsNode Then
						' Comparing a merging permission
						If Initial.Children IsNot Nothing Then
							For Each Matching In Initial.Children
								If Me.Cancelled Then
									Exit Sub
								End If
								If CompareByAccountName Then
									If Matching.IsPermissionsNode AndAlso String.Equals(Node.Principal.PrincipalName, Matching.Principal.PrincipalName, StringComparison.CurrentCultureIgnoreCase) AndAlso
									Matching.AllowOrDeny = Node.AllowOrDeny AndAlso
									Matching.ApplyTo = Node.ApplyTo AndAlso
									Matching.Permissions = Node.Permissions AndAlso
									Matching.IsInherited = Node.IsInherited Then
										PermissionsEntryFound = True
										Exit For
									End If
								Else
									If Matching.IsPermissionsNode AndAlso String.Equals(Node.Principal.Sid, Matching.Principal.Sid, StringComparison.CurrentCultureIgnoreCase) AndAlso
									Matching.AllowOrDeny = Node.AllowOrDeny AndAlso
									Matching.ApplyTo = Node.ApplyTo AndAlso
									Matching.Permissions = Node.Permissions AndAlso
									Matching.IsInherited = Node.IsInherited Then
										PermissionsEntryFound = True
										Exit For
									End If
								End If
							Next
						End If
						If Not PermissionsEntryFound Then
							Dim PermissionText As String = String.Empty
							PermissionText &= Node.DisplayText & " - " & Node.AllowOrDenyDescription & " - " & Node.SimplePermissionsDescription
							' Entries holding the Special simple permission also get the advanced
							' description in brackets, since the simple text alone does not show
							' what they grant.
							If Node.SimplePermission.Contains(PermissionsReporter.SimplePermission.Special) Then
								PermissionText &= " (" & Node.AdvancedPermissionsDescription & ")"
							End If
							PermissionText &= " - " & Node.ApplyToDisplayText
							OnChangeFound(ComparisonResultItem.ChangeType.NewPermission, Node.FullPath, "Permission entry only exists in more recent report: " & PermissionText)
						End If
					Else
						' Comparing a merging Directory
						If Initial.Children IsNot Nothing Then
							' A later directory counts as present by DisplayText alone; type and
							' content differences were already handled by the first pass's
							' recursion.
							For Each Matching In Initial.Children
								If Me.Cancelled Then
									Exit Sub
								End If
								If Not Matching.IsPermissionsNode AndAlso String.Equals(Node.DisplayText, Matching.DisplayText, StringComparison.CurrentCultureIgnoreCase) Then
									PermissionsEntryFound = True
									Exit For
								End If
							Next
						End If
						If Not PermissionsEntryFound Then
							OnChangeFound(ComparisonResultItem.ChangeType.NewDirectory, Node.FullPath, "Directory does not exist in initial report")
						End If
					End If
				Next
			End If
		End If
	End Sub

	''' <summary>
	''' Handlers run synchronously on the walking thread, so a slow handler slows the comparison.
	''' </summary>
	Private Sub OnChangeFound(ByVal Type As ComparisonResultItem.ChangeType, ByVal Path As String, ByVal Details As String)
		RaiseEvent ChangeFound(New ComparisonResultItem() With {.Type = Type, .Path = Path, .Details = Details})
	End Sub

	''' <summary>
	''' Reads _LastDirectory without locking while the walk updates it, so the reported path may lag
	''' slightly behind the walk.
	''' </summary>
	Public Sub Timer_Tick(ByVal State As Object)
		RaiseEvent ProgressChanged(String.Concat("Comparing directory: ", _LastDirectory))
	End Sub
End Class
