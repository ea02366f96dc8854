' Lazily creates one shared instance that owns a single DAO DBEngine. Instance uses double-checked
' locking: the outer test skips the lock once the instance exists, and the inner test under m_Lock
' stops two threads from each constructing one.
Imports DAO = Microsoft.Office.Interop.Access.Dao

Friend Class CSingleton

    Private Sub New()
        MyBase.New()
    End Sub

    Private Shared m_Instance As CSingleton
    Private Shared ReadOnly m_Lock As New Object()

    Public Shared ReadOnly Property Instance() As CSingleton

        Get

            If m_Instance Is Nothing Then
                SyncLock m_Lock
                    If m_Instance Is Nothing Then m_Instance = New CSingleton()
                End SyncLock
            End If
            Return (m_Instance)

        End Get

    End Property

    Private ReadOnly m_DBEngine As DAO.DBEngine = New DAO.DBEngine()

    Public ReadOnly Property DBEngine() As DAO.DBEngine

        Get
            Return (m_DBEngine)
        End Get

    End Property

End Class
