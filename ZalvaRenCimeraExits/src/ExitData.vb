''' <summary>
''' ExitData: the object the server hands to the pre and the post exit of one batch of
''' requests, so that an exit can pass its own data from one to the other. The product's exits
''' keep nothing in it.
''' </summary>
Public Class ExitData

End Class
