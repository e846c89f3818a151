' Typed collection of Composant items that adds clearing that stops timers, disposing teardown,
' XML writing with an Enabled attribute, and deep cloning. Clear and ClearAndDisposeChild both
' empty the list from its end, locking each item and stopping any ExtTimer before removing it.
' Only ClearAndDisposeChild also disposes what it removes.
#Region "Imports"

Imports System.Collections.Generic
Imports System.Xml
Imports System.Xml.Serialization

#End Region

Namespace Actionners.Composants

    <Serializable()> Public Class ComposantCollection

        Inherits ItemBaseCollection(Of Composant)

#Region "Contructors"

        Public Sub New()
            Me.New("(ComposantCollection)")
        End Sub

        Public Sub New(ByVal name As String)

            MyBase.New(name)

        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Removing the last item each time leaves earlier indices unchanged; removed items are not
        ''' disposed.
        ''' </summary>
        Public Overrides Sub Clear()

            Dim e As Composant = Nothing

            While Me.Count > 0

                e = Me.Item(Me.Count - 1)

                SyncLock e.SyncRoot

                    ' A removed ExtTimer is stopped first; other component kinds need no extra
                    ' step.
                    Dim timer As ExtTimer = TryCast(e, ExtTimer)
                    If timer IsNot Nothing Then timer.SetTimerStop()

                    Me.Remove(e)

                End SyncLock

            End While

        End Sub

        Friend Sub ClearAndDisposeChild()

            Dim e As Composant = Nothing

            While Me.Count > 0

                e = Me.Item(Me.Count - 1)

                SyncLock e.SyncRoot

                    Dim timer As ExtTimer = TryCast(e, ExtTimer)
                    If timer IsNot Nothing Then timer.SetTimerStop()

                    ' Only items that Remove reports as removed are disposed.
                    If Me.Remove(e) Then

                        e.Dispose()

                        e = Nothing

                    End If

                End SyncLock

            End While

        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then

                    Dim item As Composant

                    SyncLock Me.SyncRoot

                        ' Takes items from the front under the collection's own lock rather than
                        ' each item's, and stops no timers first.
                        While Me.Count <> 0

                            item = Me.Item(0)

                            If Me.Remove(item) Then

                                item.Dispose()

                            End If

                        End While

                    End SyncLock

                    Me.Clear()

                End If

            End If
            ' Base disposal runs on every call, even when already disposed; the flag is set only
            ' afterwards.
            MyBase.Dispose(disposing)
            Me.disposedValue = True
        End Sub

#End Region

#Region "Method : Serializable"

        Public Overrides Sub WriteXml(writer As XmlWriter)
            Dim attributes As New Dictionary(Of String, Object)
            SyncLock Me.SyncRoot
                attributes.Add("Enabled", Me.InternalEnabled)
                ' Enabled is read under the same lock as the items are written, so both reflect
                ' one state.
                XMLHelper.Serializer.CollectionsWriteXml(Me, "", writer, New String() {}, attributes)
            End SyncLock
        End Sub
#End Region

#Region "Methods for clonable"

        Public Overrides Function Clone() As Object

            Dim output As New ComposantCollection

            SyncLock Me.SyncRoot

                MyBase.CloneDataTo(output)

                ' Each child is added as its own Clone, not as the same reference.
                For Each value As Composant In Me
                    output.Add(DirectCast(value.Clone, Composant))
                Next

            End SyncLock

            Return output
        End Function

#End Region

        Private disposedValue As Boolean = False

    End Class
End Namespace
