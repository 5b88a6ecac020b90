''' <summary>
''' Removes a group by taking out one contact at a time, 100 ms apart, using removeTimer.
''' </summary>
Class FolderRemover
    ''' <summary>
    ''' Each Elapsed handler disables its timer first and re-arms it only after handling one
    ''' contact, so ticks never overlap.
    ''' </summary>
    Private WithEvents removeTimer As New System.Timers.Timer
    Private WithEvents moveTimer As New System.Timers.Timer
    Private mgr As IMIntegrationManager
    ''' <summary>
    ''' Both timers draw from this queue. A new RemoveGroup or RenameGroup call replaces it and
    ''' gname, so an instance should run one operation at a time.
    ''' </summary>
    Private usrs As List(Of IMContact)
    Private gname As String
    Private dname As String
    Public group As IMGroup
    Public msnId As Integer

    Private mIM As IMApp

    Public Sub New(ByVal im As IMApp)
        MyBase.New()
        mIM = im
    End Sub


    Private Sub removeTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles removeTimer.Elapsed
        Try
            Me.removeTimer.Enabled = False

            ' With an empty queue the timer stays off, and the list and manager are released only
            ' if the group field has a name.
            If usrs.Count = 0 Then
                If group.GroupName = "" Then
                    Exit Sub
                End If
                Me.usrs = Nothing
                Me.mgr = Nothing
                Exit Sub
            End If

            Dim remaining As New List(Of IMContact)
            Dim user As IMContact = Nothing

            ' This takes the first contact and copies the rest into a new list. If RemoveContact
            ' throws, the re-arm below is skipped and the rest stay queued.
            For Each u As IMContact In usrs
                If user Is Nothing Then
                    user = u
                Else
                    remaining.Add(u)
                End If
            Next
            usrs = remaining
            user.RemoveContact(gname)
            Me.removeTimer.Interval = 100
            Me.removeTimer.Enabled = True

        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", mIM.cRef.ToString, ex)
        End Try
    End Sub
    Private Sub moveTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles moveTimer.Elapsed
        Try
            Me.moveTimer.Enabled = False

            ' Unlike removal, an emptied queue keeps the list and manager references.
            If usrs.Count = 0 Then
                Exit Sub
            End If

            Dim remaining As New List(Of IMContact)
            Dim user As IMContact = Nothing

            For Each u As IMContact In usrs
                If user Is Nothing Then
                    user = u
                Else
                    remaining.Add(u)
                End If
            Next
            usrs = remaining
            user.MoveToGroup(dname, gname)
            Me.moveTimer.Interval = 100
            Me.moveTimer.Enabled = True

        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", mIM.cRef.ToString, ex)
        End Try
    End Sub
    Public Sub RemoveGroup(ByRef img As IMGroup, ByRef manager As IMIntegrationManager)
        ' A Nothing group does nothing. Private-network contacts are never queued, and the group
        ' field is not set here.
        If Not img Is Nothing Then
            usrs = New List(Of IMContact)
            mgr = manager
            gname = img.GroupName

            For Each User As IMContact In img
                If User.NetworkType <> IMNetworkType.IMNetworkTypePrivate Then
                    usrs.Add(User)
                End If
            Next
            Me.removeTimer.Interval = 100
            Me.removeTimer.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' img must not be Nothing here. Contacts come from img.contacts rather than from enumerating
    ''' the group.
    ''' </summary>
    Public Sub RenameGroup(ByRef img As IMGroup, ByRef manager As IMIntegrationManager, ByRef NewName As String)
        usrs = New List(Of IMContact)
        mgr = manager
        gname = img.GroupName
        dname = NewName
        ' MSN contacts also leave the old folder at once. Each queued contact is moved later by
        ' moveTimer_Elapsed, one per tick.
        For Each User As IMContact In img.contacts
            If User.NetworkType <> IMNetworkType.IMNetworkTypePrivate Then
                If User.NetworkType = IMNetworkType.IMNetworkTypeMSN Then
                    mgr.MSN.RemoveContactFromFolder(User.Username, img.GroupName)
                End If
                usrs.Add(User)
            End If
        Next
        Me.moveTimer.Interval = 100
        Me.moveTimer.Enabled = True
    End Sub
End Class
