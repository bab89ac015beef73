''' <summary>
''' Ranks ACL entry kinds as integers 0 to 5, with each group-qualified kind one above its plain
''' role or user kind.
''' </summary>
Public Enum ACLEntryPrecedence As Integer
  ePrecedence_None = 0
  ePrecedence_Group = 1
  ePrecedence_Role = 2
  ePrecedence_GroupRole = 3
  ePrecedence_User = 4
  ePrecedence_GroupUser = 5
End Enum
