''' <summary>
''' Method-level attribute that stores a name given at construction and exposes it read-only through
''' Name, which the debugger display also shows.
''' </summary>
<AttributeUsage(AttributeTargets.Method), DebuggerDisplay("Name = {Name}")>
Public Class BusinessEntityMethodDescriptor
    Inherits Attribute

#Region " Constructors "

    Public Sub New(methodName As String)

        ' An empty name is rejected as well, with ArgumentNullException.
        If String.IsNullOrEmpty(methodName) Then Throw New ArgumentNullException("methodName", "Argument cannot be Nothing or empty.")

        m_Name = methodName

    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Assigned only in the constructor after validation, so it is never Nothing or empty once an
    ''' instance exists.
    ''' </summary>
    Private m_Name As String

    Public ReadOnly Property Name As String
        <DebuggerStepThrough()> Get
            Return m_Name
        End Get
    End Property

#End Region


End Class
