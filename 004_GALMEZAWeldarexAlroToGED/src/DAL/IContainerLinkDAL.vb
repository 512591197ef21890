Namespace DAL
  ''' <summary>
  ''' Represents the Container link DAL
  ''' </summary>
  ''' <remarks>Encapsulate the communication with ContainerLink table</remarks>
  Public Interface IContainerLinkDAL

    ''' <summary>
    ''' Gets the containerLink Name
    ''' </summary>
    ''' <param name="linkNo"></param>
    ''' <returns></returns>
    Function FetchContainerLinkNameWithLinkNo(ByVal linkNo As Long) As String

  End Interface
End Namespace
