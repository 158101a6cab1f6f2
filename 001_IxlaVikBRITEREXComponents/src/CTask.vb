''' <summary>
''' Holds one task's fields (folder, category, recurrence and notification ids, priority, status,
''' name, description, assignee, completion and dates) together with a dirty flag that tracks
''' whether they changed. Every scalar setter sets m_Modified only when the new value differs from
''' the stored one, and the date setters also ignore same-day changes while the task's ID is 0.
''' GetValuesFromRS fills the fields straight from a record-like object, bypassing the setters so
''' loading does not mark the task modified. ResetFlags then clears this object's flag and those of
''' its recurrence and notification objects, so a caller typically loads, resets, edits and then
''' checks IsModified.
''' </summary>
Public Class CTask
    Inherits CAMFItem

    ''' <summary>
    ''' Dirty flag raised by the setters below; only ResetFlags or the IsModified setter lower it.
    ''' </summary>
    Private m_Modified As Boolean = False
    Private m_FolderID As Long = 0
    Private m_CategoryID As Long = 0
    Private m_RecurrenceID As Long = 0
    Private m_NotificationID As Long = 0
    Private m_Priority As String = "1"
    Private m_StatusID As Long = 0
    Private m_Name As String = ""
    Private m_Description As String = ""
    Private m_AssignedTo As String = ""
    Private m_Completed As Integer = 0
    ''' <summary>
    ''' All four dates start at the moment of construction, which is why the date setters below
    ''' tolerate same-day differences on an unsaved task.
    ''' </summary>
    Private m_StartDate As Date = Now
    Private m_DueDate As Date = Now
    Private m_DateCompleted As Date = Now
    Private m_DateLastUpdate As Date = Now
    Private m_Notification As New CNotification
    Private m_Recurrence As New CRecurrence
    ''' <summary>
    ''' Unlike the other ids, which start at 0, the colour coding id starts at -1.
    ''' </summary>
    Private m_ColorCodingID As Long = -1


    ''' <summary>
    ''' Replacing the child object does not touch m_Modified; ResetFlags calls a method on whatever
    ''' is held here, so assigning Nothing would make ResetFlags throw.
    ''' </summary>
    Public Property Recurrence() As CRecurrence
        Get
            Return m_Recurrence
        End Get
        Set(ByVal Value As CRecurrence)
            m_Recurrence = Value
        End Set
    End Property

    Public Property Notification() As CNotification
        Get
            Return m_Notification
        End Get
        Set(ByVal Value As CNotification)
            m_Notification = Value
        End Set
    End Property

    ''' <summary>
    ''' The property is Integer while the field is Long, so values pass through a widening on set
    ''' and a narrowing on get; an equal value leaves the dirty flag unchanged.
    ''' </summary>
    Public Property FolderID() As Integer
        Get
            Return m_FolderID
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_FolderID Then
                m_FolderID = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property CategoryID() As Integer
        Get
            Return m_CategoryID
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_CategoryID Then
                m_CategoryID = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property NotificationID() As Integer
        Get
            Return m_NotificationID
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_NotificationID Then
                m_NotificationID = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property RecurrenceID() As Integer
        Get
            Return m_RecurrenceID
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_RecurrenceID Then
                m_RecurrenceID = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property Priority() As String
        Get
            Return m_Priority
        End Get
        Set(ByVal Value As String)
            ' StrComp returns 0 for equal strings, so re-assigning the same text does not flag the
            ' task.
            If StrComp(Value, m_Priority) <> 0 Then
                m_Priority = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property StatusID() As Integer
        Get
            Return m_StatusID
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_StatusID Then
                m_StatusID = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            If StrComp(Value, m_Name) <> 0 Then
                m_Name = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property Description() As String
        Get
            Return m_Description
        End Get
        Set(ByVal Value As String)
            If StrComp(Value, m_Description) <> 0 Then
                m_Description = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property AssignedTo() As String
        Get
            Return m_AssignedTo
        End Get
        Set(ByVal Value As String)
            If StrComp(Value, m_AssignedTo) <> 0 Then
                m_AssignedTo = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property Completed() As Integer
        Get
            Return m_Completed
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_Completed Then
                m_Completed = Value
                m_Modified = True
            End If
        End Set
    End Property

    Public Property DateCompleted() As Date
        Get
            Return m_DateCompleted
        End Get
        Set(ByVal Value As Date)
            ' Example: on a task with ID 0, the field holds today 14:04:59 and the setter receives
            ' today 14:05:02; the values differ but both short-date strings match, so the flag
            ' stays down. Receiving tomorrow's date, or any differing value when ID is 5, sets the
            ' flag. Both sides use the same current-culture format, so the comparison is by
            ' calendar day.
            If Value <> m_DateCompleted Then
                'defect - if the item has just been created, just set the dates are the same
                '         cos they wont be the same to the second as it takes time to changed the class
                '         values to the screen values
                If StrComp(Value.ToShortDateString, Now.ToShortDateString) = 0 And Me.ID = 0 Then
                Else
                    m_Modified = True
                End If
            End If
            ' The new value is stored whether or not the flag was raised, so the date is kept even
            ' when the change is treated as not modifying.
            m_DateCompleted = Value
        End Set
    End Property

    Public Property StartDate() As Date
        Get
            Return m_StartDate
        End Get
        Set(ByVal Value As Date)
            If Value <> m_StartDate Then
                'defect - if the item has just been created, just set the dates are the same
                '         cos they wont be the same to the second as it takes time to changed the class
                '         values to the screen values
                If StrComp(Value.ToShortDateString, Now.ToShortDateString) = 0 And Me.ID = 0 Then
                Else
                    m_Modified = True
                End If
            End If
            m_StartDate = Value
        End Set
    End Property

    Public Property DueDate() As Date
        Get
            Return m_DueDate
        End Get
        Set(ByVal Value As Date)
            If Value <> m_DueDate Then
                'defect - if the item has just been created, just set the dates are the same
                '         cos they wont be the same to the second as it takes time to changed the class
                '         values to the screen values
                If StrComp(Value.ToShortDateString, Now.ToShortDateString) = 0 And Me.ID = 0 Then
                Else
                    m_Modified = True
                End If
            End If
            m_DueDate = Value
        End Set
    End Property

    Public Property DateLastUpdate() As Date
        Get
            Return m_DateLastUpdate
        End Get
        Set(ByVal Value As Date)
            If Value <> m_DateLastUpdate Then
                'defect - if the item has just been created, just set the dates are the same
                '         cos they wont be the same to the second as it takes time to changed the class
                '         values to the screen values
                If StrComp(Value.ToShortDateString, Now.ToShortDateString) = 0 And Me.ID = 0 Then
                Else
                    m_Modified = True
                End If
            End If
            m_DateLastUpdate = Value
        End Set
    End Property

    ''' <summary>
    ''' Reports only this object's own flag; the recurrence and notification flags are not read
    ''' here, though ResetFlags clears them.
    ''' </summary>
    Public Property IsModified() As Boolean
        Get
            IsModified = m_Modified
        End Get
        Set(ByVal Value As Boolean)
            m_Modified = Value
        End Set
    End Property

    ''' <summary>
    ''' An ID of 0 is the same test the date setters use to treat the task as unsaved.
    ''' </summary>
    Public ReadOnly Property IsNew() As Boolean
        Get
            If Me.ID = 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Property ColorCodingID() As Long
        Get
            Return m_ColorCodingID
        End Get
        Set(ByVal Value As Long)
            If Value <> m_ColorCodingID Then
                m_ColorCodingID = Value
                m_Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Clears the dirty state of this task and both child objects together, so a freshly loaded
    ''' task starts unmodified.
    ''' </summary>
    Public Sub ResetFlags()
        m_Modified = False
        m_Recurrence.ResetFlags()
        m_Notification.ResetFlags()

    End Sub

    ''' <summary>
    ''' Rs is late-bound, so any object exposing an Item accessor that takes a column name works;
    ''' the reads are resolved at run time.
    ''' </summary>
    Public Sub GetValuesFromRS(ByRef Rs As Object)
        Try
            With Rs

                ' Each column is read in its own Try, so a missing column or a value that will not
                ' convert (for example a database null into a Date) leaves that field at its
                ' previous value and the remaining columns still load.
                Try
                    Me.ID = .Item("TSK_ID")
                Catch ex As Exception
                End Try

                Try
                    ' Writing the fields directly rather than through the properties keeps
                    ' m_Modified unchanged while loading.
                    m_FolderID = .Item("TSK_FolderID")
                Catch ex As Exception
                End Try

                Try
                    m_RecurrenceID = .Item("TSK_RecurrenceID")
                Catch ex As Exception
                End Try

                Try
                    m_NotificationID = .Item("TSK_NotificationID")
                Catch ex As Exception
                End Try

                Try
                    m_CategoryID = .Item("TSK_CategoryID")
                Catch ex As Exception
                End Try

                ' A non-string column value is converted to the String field on assignment.
                Try
                    m_Priority = .Item("TSK_Priority")
                Catch ex As Exception
                End Try

                Try
                    m_StatusID = .Item("TSK_StatusID")
                Catch ex As Exception
                End Try

                Try
                    m_Name = .Item("TSK_Name")
                Catch ex As Exception
                End Try

                Try
                    m_Description = .Item("TSK_Description")
                Catch ex As Exception
                End Try

                Try
                    m_DueDate = .Item("TSK_DueDate")
                Catch ex As Exception
                End Try

                Try
                    m_StartDate = .Item("TSK_StartDate")
                Catch ex As Exception
                End Try

                Try
                    m_AssignedTo = .Item("TSK_AssignedTo")
                Catch ex As Exception
                End Try

                Try
                    m_Completed = .Item("TSK_Completed")
                Catch ex As Exception
                End Try

                Try
                    m_DateCompleted = .Item("TSK_DateCompleted")
                Catch ex As Exception
                End Try

                Try
                    m_DateLastUpdate = .Item("TSK_DateLastUpdate")
                Catch ex As Exception
                End Try

                Try
                    m_ColorCodingID = .Item("TSK_ColorCodingID")
                Catch ex As Exception
                End Try

            End With
        Catch ex As Exception
            ' Only a failure outside the per-field blocks, such as on entering the With block,
            ' reaches here; the message is prefixed and rethrown as a new Exception, which drops
            ' the original exception object.
            Throw New Exception("CAlarm GetValuesFromRS: " & ex.Message)
        End Try
    End Sub

End Class
