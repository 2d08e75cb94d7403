Namespace Visibility_Portal_RG
    ''' <summary>
    ''' A tag the reader has seen, with where it stands in its handling.
    ''' </summary>
    Public Class TagRecord
        Public Enum TagStatus
            None
            Read
            Visibility
            Expired
        End Enum

        Public Status As TagStatus = TagStatus.None
        Public ReadOnly Activity As M5eControl.TagActivity

        Private Sub New(ByVal Activity As M5eControl.TagActivity)
            Me.Activity = Activity
        End Sub

        Public Shared Function Create(ByVal Activity As M5eControl.TagActivity) As TagRecord
            Return New TagRecord(Activity)
        End Function
    End Class

    ''' <summary>
    ''' The tags the reader has seen, keyed by their serialized TID. Safe to use from the reader
    ''' thread and others at once.
    ''' </summary>
    Public Class TagManager
        Private ReadOnly mTags As New Dictionary(Of String, TagRecord)

        Public Shared Function Create() As TagManager
            Return New TagManager()
        End Function

        Public Function Contains(ByVal Key As String) As Boolean
            SyncLock mTags
                Return mTags.ContainsKey(Key)
            End SyncLock
        End Function

        Public Function FindTagRecord(ByVal Key As String) As TagRecord
            Dim Found As TagRecord = Nothing
            SyncLock mTags
                mTags.TryGetValue(Key, Found)
            End SyncLock
            Return Found
        End Function

        ''' <summary>Adds the record, or replaces the one with the same key.</summary>
        Public Sub InsertTag(ByVal Record As TagRecord)
            SyncLock mTags
                mTags(Record.Activity.SerializedTIDString) = Record
            End SyncLock
        End Sub
    End Class
End Namespace
