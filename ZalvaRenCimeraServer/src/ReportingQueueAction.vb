''' <summary>
''' Lists the three reporting queue actions, Add, Update and Delete, with implicit values 0 to 2.
''' </summary>
Public Enum ReportingQueueAction
  Add
  Update
  Delete
End Enum
