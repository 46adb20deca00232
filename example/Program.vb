Imports System.Data.SqlClient

''' <summary>
''' Connects through ConnectivitySqlConnection, creates a table, saves two customers and loads them
''' back with SqlLoadBuilderWithContext. Its one argument is the connection string.
''' </summary>
Module Program

    Public Class Customer
        Inherits BusinessEntityBaseWithSavePattern

        ''' <summary>
        ''' Each descriptor is built once from a property lambda. It is then shared by the change
        ''' notices, the data key and the save and load builders below.
        ''' </summary>
        Public Shared ReadOnly IDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(c As Customer) c.ID)
        Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(c As Customer) c.Name)
        Public Shared ReadOnly BalanceDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(c As Customer) c.Balance)

        Private m_ID As Integer
        Private m_Name As String
        Private m_Balance As Decimal

        Public Sub New()
        End Sub

        Public Sub New(id As Integer)
            m_ID = id
        End Sub

        ''' <summary>
        ''' The key's only element is taken from m_ID. So the id passed to New(id) becomes the saved
        ''' key.
        ''' </summary>
        Protected Overrides Function GetNewDataKey() As DataKey
            Dim key As New DataKey(Of Integer)
            key.Element1 = key.GetNewElement(IDDescriptor, m_ID)
            Return key
        End Function

        <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
        Public ReadOnly Property ID As Integer
            Get
                ' Once a data key exists, ID is read from its Element1 and not from m_ID. This is
                ' how loaded customers, whose m_ID stays 0, still report their stored ID.
                Return If(IsDataKeyInitialised(), GetDataKey(Of Integer).Element1.Value, m_ID)
            End Get
        End Property

        <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50)>
        Public Property Name As String
            Get
                Return m_Name
            End Get
            Set(value As String)
                ' The notice is raised on every assignment, with no check for an unchanged value.
                m_Name = value
                OnPropertyChanged(NameDescriptor)
            End Set
        End Property

        <BusinessEntityPropertyDescriptor(SqlDbType.Decimal, Precision:=18, Scale:=2)>
        Public Property Balance As Decimal
            Get
                Return m_Balance
            End Get
            Set(value As Decimal)
                m_Balance = value
                OnPropertyChanged(BalanceDescriptor)
            End Set
        End Property

        Protected Overrides ReadOnly Property DatabaseTableName As String
            Get
                Return "Customer"
            End Get
        End Property

        Protected Overrides Function GetSaveBuilder() As SqlBuilder
            Dim builder = MyBase.GetSaveBuilder()
            ' The ID column is flagged as the key column, matching the PRIMARY KEY declared in
            ' Main.
            builder.AddColumn(IDDescriptor, ID).IsPrimaryKeyColumn = True
            builder.AddColumn(NameDescriptor, Name)
            builder.AddColumn(BalanceDescriptor, Balance)
            Return builder
        End Function

        Public Shared Function Load(conn As SqlConnection) As List(Of Customer)
            Dim builder = GetLoadBuilder(Of Customer)()
            builder.DatabaseTable = "Customer"
            ' Each row gets a customer from the parameterless constructor. The ID column goes into
            ' the data key's Element1, not into m_ID.
            builder.GetAndSetEntityFactory(Of Integer)(Function() New Customer, False).AddDataKeyElement(Of Integer)(IDDescriptor, Sub(key, value) key.Element1 = value)
            ' Loaded values are written straight to the fields, so loading raises no change
            ' notices from the setters.
            builder.AddColumn(Of String, Customer)(NameDescriptor, Sub(c, value) c.m_Name = value)
            builder.AddColumn(Of Decimal, Customer)(BalanceDescriptor, Sub(c, value) c.m_Balance = value)
            Return builder.Load(conn)
        End Function
    End Class

    Sub Main(args As String())
        Dim connectivity As New ConnectivitySqlConnection("Example", "FenvoRix Foundation example")
        ' Initialise returns False on failure, and the exception it kept is then thrown. A missing
        ' first argument throws before that call.
        If Not connectivity.Initialise(args(0)) Then Throw connectivity.Exception
        Using conn = connectivity.GetSqlConnection()
            conn.Open()
            ' The statement fails if the Customer table already exists, so a second run against
            ' the same database throws here.
            Using cmd As New SqlCommand("CREATE TABLE [dbo].[Customer] ([ID] [int] NOT NULL PRIMARY KEY, [Name] [nvarchar](50) NULL, [Balance] [decimal](18, 2) NOT NULL)", conn)
                cmd.ExecuteNonQuery()
            End Using
            ' The IDs come from the constructor. Name and Balance are set afterwards, so each
            ' raises a change notice before the save.
            Dim customers = {New Customer(1) With {.Name = "Ada", .Balance = 12.5D}, New Customer(2) With {.Name = "Brian", .Balance = 99.95D}}
            Console.WriteLine("Saved rows: " & BusinessEntityBaseWithSavePattern.SaveEntities(customers, conn))
            ' Reading back uses the same open connection, after SaveEntities has returned.
            For Each loaded In Customer.Load(conn)
                Console.WriteLine("Customer {0}: {1}, balance {2}", loaded.ID, loaded.Name, loaded.Balance)
            Next
        End Using
    End Sub

End Module
