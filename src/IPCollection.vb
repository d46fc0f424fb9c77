Imports Microsoft.VisualBasic
Imports Rebex
Imports Rebex.Net
Imports System
Imports System.Threading

''' <summary>
''' the IPCollection Class
''' </summary>
'''
Public Class IPCollection

    ''' <summary>
    ''' the Object that is shared and used by the lock command
    ''' </summary>
    Public ReadOnly SyncRoot As New Object

    ''' <summary>
    '''  the Collection of IPSessions
    ''' </summary>
    Private ReadOnly myCollection As New Collection

    ''' <summary>
    '''   the delegate for the IP sessions
    ''' </summary>
    Private ReadOnly myDelegate As IPConnectionDelegate


    ''' <summary>
    ''' The class IPCollection Sub New()
    ''' sets initial parameter
    ''' </summary>
    ''' <param name="delgate">The delgate of the IP sessions.</param>
    Public Sub New(ByVal delgate As IPConnectionDelegate)

        myDelegate = delgate

    End Sub


    ''' <summary>
    ''' Get IPConnectionDelegate
    ''' </summary>
    ''' <value></value>
    ''' <remarks>.</remarks>
    Protected ReadOnly Property ConnectionDelegate() As IPConnectionDelegate
        Get
            Return myDelegate
        End Get
    End Property

    ''' <summary>
    ''' Collection contains Key
    ''' </summary>
    ''' <param name="key">The key String of the collection.</param>
    ''' <value>returns true or false</value>
    ''' <remarks>.</remarks>
    '''
    Public Function Contains(ByVal key As String) As Boolean
        ' Like every member here, failures are logged with session ID -1 and not thrown. A
        ' False result can therefore also mean the lookup failed.
        Dim returnValue As Boolean = False

        Try
            SyncLock SyncRoot
                Try
                    ' Keys of a Visual Basic Collection are compared without regard to case.
                    returnValue = myCollection.Contains(key)

                Catch ex As Exception
                    myDelegate.EventLogMessage(-1, "Exception IPCollection.Contains")
                End Try

            End SyncLock
        Catch ex As Exception
            myDelegate.EventLogMessage(-1, "Exception Synclock IPCollection.Contains")
        End Try

        Return returnValue

    End Function


    ''' <summary>
    ''' Get Count of Collection
    ''' </summary>
    ''' <value>returns count as `Integer`</value>
    ''' <remarks>.</remarks>
    '''
    Public Function Count() As Integer
        Dim returnValue As Integer = 0

        Try
            SyncLock SyncRoot
                Try
                    ' A count can be stale by the time it is used. A caller that also reads
                    ' items by position can hold SyncLock on SyncRoot across both calls.
                    returnValue = myCollection.Count

                Catch ex As Exception
                    myDelegate.EventLogMessage(-1, "Exception IPCollection.Count")
                End Try

            End SyncLock
        Catch ex As Exception
            myDelegate.EventLogMessage(-1, "Exception Synclock IPCollection.Count")
        End Try

        Return returnValue

    End Function


    ''' <summary>
    ''' Add Items to the Collection
    ''' </summary>
    ''' <param name="value">The value of the collection item.</param>
    ''' <param name="key">The key of the collection item.</param>
    ''' <remarks>.</remarks>
    '''
    Public Sub Add(ByVal value As Object, ByVal key As String)

        Try
            SyncLock SyncRoot
                Try
                    ' A key already in the collection makes Add throw. The error is only
                    ' logged and the new item is not stored.
                    myCollection.Add(value, key)

                Catch ex As Exception
                    myDelegate.EventLogMessage(-1, "Exception IPCollection.Add")
                End Try

            End SyncLock
        Catch ex As Exception
            myDelegate.EventLogMessage(-1, "Exception Synclock IPCollection.Add")
        End Try

    End Sub


    ''' <summary>
    ''' Remove an item from the Collection
    ''' uses the item key as identifier
    ''' </summary>
    ''' <param name="key">The key of the collection item.</param>
    ''' <remarks>.</remarks>
    '''
    Public Sub Remove(ByVal key As String)

        Try
            SyncLock SyncRoot
                Try
                    ' Removing a key that is not present throws, is only logged, and leaves
                    ' the collection unchanged.
                    myCollection.Remove(key)

                Catch ex As Exception
                    myDelegate.EventLogMessage(-1, "Exception IPCollection.Remove")
                End Try

            End SyncLock
        Catch ex As Exception
            myDelegate.EventLogMessage(-1, "Exception Synclock IPCollection.Add")
        End Try

    End Sub


    ''' <summary>
    ''' Remove an item from the Collection
    ''' uses the position of the item in the collection as identifier
    ''' </summary>
    ''' <param name="itemListElement">The listposition of the collection item.</param>
    ''' <remarks>.</remarks>
    '''
    Public Sub RemoveItem(ByVal itemListElement As Integer)

        Try
            SyncLock SyncRoot
                Try
                    ' Positions are 1-based. After removal, every later item moves down one
                    ' position.
                    myCollection.Remove(itemListElement)

                Catch ex As Exception
                    myDelegate.EventLogMessage(-1, "Exception Synclock IPCollection.RemoveItem")
                End Try

            End SyncLock
        Catch ex As Exception
            myDelegate.EventLogMessage(-1, "Exception Synclock IPCollection.RemoveItem")
        End Try

    End Sub


    ''' <summary>
    ''' Returns the item from the Collection 
    ''' </summary>
    ''' <param name="key">The key of the collection item.</param>
    ''' <remarks>.</remarks>
    '''
    Public Function Item(ByVal key As String) As Object
        Dim returnValue As Object = Nothing

        Try
            SyncLock SyncRoot
                Try
                    ' A missing key returns Nothing after the error is logged.
                    returnValue = myCollection.Item(key)

                Catch ex As Exception
                    myDelegate.EventLogMessage(-1, "Exception IPCollection.Item")
                End Try

            End SyncLock
        Catch ex As Exception
            myDelegate.EventLogMessage(-1, "Exception Synclock IPCollection.Item")
        End Try

        Return returnValue

    End Function


    ''' <summary>
    ''' Returns the item from the Collection 
    ''' </summary>
    ''' <param name="index">The position of the Collection item.</param>
    ''' <remarks>.</remarks>
    '''
    Public Function ItemList(ByVal index As Integer) As Object
        Dim returnValue As Object = Nothing

        Try
            SyncLock SyncRoot
                Try
                    ' Only the upper bound is checked. With 3 items, index 3 returns the third
                    ' and 4 returns Nothing. An index of 0 or less throws, is logged and also
                    ' returns Nothing.
                    If index <= myCollection.Count Then
                        returnValue = myCollection.Item(index)
                    Else
                        returnValue = Nothing
                    End If

                Catch ex As Exception
                    myDelegate.EventLogMessage(-1, "Exception IPCollection.ItemList")
                End Try

            End SyncLock
        Catch ex As Exception
            myDelegate.EventLogMessage(-1, "Exception Synclock IPCollection.ItemList")
        End Try

        Return returnValue

    End Function


    ''' <summary>
    ''' get only the keys from Collection
    ''' </summary>
    ''' <remarks>.</remarks>
    '''
    Public Function GetKeys() As Collection
        ' Builds a new Collection of session IDs with no keys, so the caller can iterate it
        ' without holding a lock.
        Dim returnValue As New Collection

        Try
            SyncLock SyncRoot
                Try

                    ' Every item must be an IPSession. Any other object throws here, and the
                    ' IDs gathered up to that point are returned.
                    For Each ipSession As IPSession In myCollection
                        returnValue.Add(ipSession.ID)
                    Next

                Catch ex As Exception
                    myDelegate.EventLogMessage(-1, "Exception IPCollection.GetKeys")
                End Try

            End SyncLock
        Catch ex As Exception
            myDelegate.EventLogMessage(-1, "Exception Synclock IPCollection.GetKeys")
        End Try

        Return returnValue

    End Function

End Class
