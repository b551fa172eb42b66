' Stands in for TagManager of the maker's NorthernApex library: tells a newly read tag from one
' it holds, and forgets tags so that they are reported again.
Imports System.Collections.Generic

Namespace NorthernApex.GalaxyTrack.TagStructure
    Public Class TagManager
        Public Enum TagStatus
            [New]
            Existing
        End Enum

        Private Class HeldTag
            Public LastRead As DateTime
            Public ReportedNew As DateTime
        End Class

        Private ReadOnly mTags As New Dictionary(Of String, HeldTag)
        Private ReadOnly mReportAgainMs As Integer
        Private ReadOnly mNotReadMs As Integer
        Private ReadOnly mPurgeEveryMs As Integer
        Private mLastPurge As DateTime = DateTime.UtcNow

        ''' <param name="id">Which manager this is; the stand-in does not use it.</param>
        ''' <param name="reportAgainMs">A held tag is dropped this long after it was last reported New.</param>
        ''' <param name="notReadMs">A held tag is dropped when it has not been read for this long.</param>
        ''' <param name="purgeEveryMs">How often AddTag drops the tags that have expired.</param>
        Public Sub New(ByVal id As Integer, ByVal reportAgainMs As Integer, ByVal notReadMs As Integer, ByVal purgeEveryMs As Integer)
            mReportAgainMs = reportAgainMs
            mNotReadMs = notReadMs
            mPurgeEveryMs = purgeEveryMs
        End Sub

        Public Function AddTag(ByVal hex As String) As TagStatus
            SyncLock mTags
                Dim now As DateTime = DateTime.UtcNow
                If (now - mLastPurge).TotalMilliseconds >= mPurgeEveryMs Then
                    mLastPurge = now
                    For Each key In New List(Of String)(mTags.Keys)
                        Dim held = mTags(key)
                        If (now - held.LastRead).TotalMilliseconds >= mNotReadMs OrElse
                           (now - held.ReportedNew).TotalMilliseconds >= mReportAgainMs Then mTags.Remove(key)
                    Next
                End If

                Dim tag As HeldTag = Nothing
                If mTags.TryGetValue(hex, tag) Then
                    tag.LastRead = now
                    Return TagStatus.Existing
                End If
                mTags(hex) = New HeldTag With {.LastRead = now, .ReportedNew = now}
                Return TagStatus.New
            End SyncLock
        End Function
    End Class
End Namespace
