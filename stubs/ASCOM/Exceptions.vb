' Stand-in for the ASCOM Platform's exception library: the driver exceptions that the driver
' throws, each a DriverException with ASCOM's error number.
Namespace ASCOM

    Public Class DriverException
        Inherits Exception

        ''' <summary>
        ''' The stub keeps the error number only in HResult; ASCOM's DriverException also exposes it
        ''' through a Number property.
        ''' </summary>
        Public Sub New(message As String, number As Integer)
            MyBase.New(message)
            HResult = number
        End Sub
    End Class

    Public Class NotConnectedException
        Inherits DriverException

        Public Sub New(message As String)
            MyBase.New(message, &H80040407)
        End Sub
    End Class

    Public Class PropertyNotImplementedException
        Inherits DriverException

        Public Sub New([property] As String, accessorSet As Boolean)
            MyBase.New("Property " & [property] & If(accessorSet, " write", " read") & " is not implemented in this driver.", &H80040400)
        End Sub
    End Class

    Public Class MethodNotImplementedException
        Inherits DriverException

        Public Sub New(method As String)
            MyBase.New("Method " & method & " is not implemented in this driver.", &H80040400)
        End Sub
    End Class

    Public Class ActionNotImplementedException
        Inherits DriverException

        Public Sub New(message As String)
            MyBase.New(message, &H8004040C)
        End Sub
    End Class

    Public Class InvalidValueException
        Inherits DriverException

        Public Sub New(propertyOrMethod As String, value As String, range As String)
            MyBase.New(propertyOrMethod & " - '" & value & "' is an invalid value. The valid range is: " & range & ".", &H80040401)
        End Sub
    End Class

End Namespace
