Option Explicit On
Imports ZalvaRen.Cimera.Common

Public Interface ICanQuery

  '------------------------------------------------------------
  ' Query
  '
  ' description: submits a query to retrieve 1 or more MembershipInstance, returns all results
  '
  ' parameters: rzSecurityToken = to authenticate login and lookup SessionKey and current user
  '             rzCimeraDb = Contains meta info about a Cimera database
  '             rzQuery = a query object
  '            
  ' returns:  rcolResults = result collection (containing Instances, Items, or Buckets) retrieved by query
  '           Err object describing errors, if any
  ' retval:   0=success, nonzero=failure
  '------------------------------------------------------------
  Function Query(ByRef rzSecurityToken As SecurityToken, ByRef rzCimeraDb As CimeraDb, ByRef rzQuery As CIQuery, ByRef rcolResults As KeyedCollection, ByRef rzErr As ErrorInfo) As Integer

End Interface
