Imports SAPConsBase

''' <summary>
''' An abstract class to define basic structure of all other classes
''' </summary>
'''
''' <remarks>$Date$ $Revision$</remarks>
Friend MustInherit Class CCharBase
  ''' <summary>
  ''' Local storage for readed data.
  ''' </summary>
  '''
  ''' <remarks>$Author$</remarks>
  Protected ReadOnly m_Data As List(Of CValue)

  ''' <summary>
  ''' Default class constructor.
  ''' </summary>
  '''
  ''' <remarks>$Date$ $Revision$</remarks>
  Protected Sub New()
    MyBase.New()
    ' Filled and cleared by the Load of each subclass.
    m_Data = New List(Of CValue)()
  End Sub

#Region "class properties"

  ''' <summary>
  ''' Access to local data.
  ''' </summary>
  '''
  ''' <remarks>$Date$ $Revision$</remarks>
  Friend ReadOnly Property Result() As IEnumerable(Of CValue)
    Get
      ' Returns the stored list itself, so a later Load empties and refills the same list a
      ' caller may still hold.
      Return m_Data
    End Get
  End Property

#End Region

End Class
