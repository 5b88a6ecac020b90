''' <summary>
''' Removes a group by taking out one contact at a time, 100 ms apart, using timer1.
''' </summary>
Class FolderRemover2
    Private WithEvents timer1 As New System.Timers.Timer
    Private WithEvents timer2 As New System.Timers.Timer
    Private mgr As IMIntegrationManager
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


    Private Sub timer1_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timer1.Elapsed
        Try
            ' Stops the timer so the next contact is handled only after this one finishes.
            Me.timer1.Enabled = False

            ' An empty list ends the run with the timer left off.
            If usrs.Count = 0 Then
                If group.GroupName = "" Then
                    Exit Sub
                End If
                Me.usrs = Nothing
                Me.mgr = Nothing
                Exit Sub
            End If

            Dim usrs2 As New List(Of IMContact)
            Dim user As IMContact = Nothing

            ' Splits off the first contact and keeps the rest. Example: [a, b, c] handles a and
            ' leaves [b, c].
            For Each u As IMContact In usrs
                If user Is Nothing Then
                    user = u
                Else
                    usrs2.Add(u)
                End If
            Next
            usrs = usrs2
            user.RemoveContact(gname)
            Me.timer1.Interval = 100
            Me.timer1.Enabled = True

        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", mIM.cRef.ToString, ex)
        End Try
    End Sub
    Private Sub timer2_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timer2.Elapsed
        Try
            Me.timer2.Enabled = False

            ' An empty list ends the run with the timer left off.
            If usrs.Count = 0 Then
                Exit Sub
            End If

            Dim usrs2 As New List(Of IMContact)
            Dim user As IMContact = Nothing

            For Each u As IMContact In usrs
                If user Is Nothing Then
                    user = u
                Else
                    usrs2.Add(u)
                End If
            Next
            usrs = usrs2
            user.MoveToGroup(dname, gname)
            Me.timer2.Interval = 100
            Me.timer2.Enabled = True

        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", mIM.cRef.ToString, ex)
        End Try
    End Sub
    Public Sub RemoveGroup(ByRef img As IMGroup, ByRef manager As IMIntegrationManager)
        If Not img Is Nothing Then
            usrs = New List(Of IMContact)
            mgr = manager
            gname = img.GroupName

            For Each User As IMContact In img
                ' Contacts on the private network are never queued.
                If User.NetworkType <> IMNetworkType.IMNetworkTypePrivate Then
                    usrs.Add(User)
                End If
            Next
            Me.timer1.Interval = 100
            Me.timer1.Enabled = True
        End If
    End Sub

    Public Sub RenameGroup(ByRef img As IMGroup, ByRef manager As IMIntegrationManager, ByRef NewName As String)
        usrs = New List(Of IMContact)
        mgr = manager
        gname = img.GroupName
        dname = NewName
        ' MSN contacts also leave the old folder at once. Each queued contact is moved later by
        ' timer2_Elapsed, one per tick.
        For Each User As IMContact In img.contacts
            If User.NetworkType <> IMNetworkType.IMNetworkTypePrivate Then
                If User.NetworkType = IMNetworkType.IMNetworkTypeMSN Then
                    mgr.MSN.RemoveContactFromFolder(User.Username, img.GroupName)
                End If
                usrs.Add(User)
            End If
        Next
        Me.timer2.Interval = 100
        Me.timer2.Enabled = True
    End Sub
End Class
