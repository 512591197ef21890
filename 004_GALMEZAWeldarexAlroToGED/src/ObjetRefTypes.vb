''' <summary>
''' Ways one object comes to reference another, numbered 1 to 4.
''' </summary>
Public Enum ObjetRefTypes
  EmailReply = 1
  ManuallyObjectReference = 2
  TaskObjectReference = 3
  AutomaticObjectRef = 4
End Enum
