' Models a saved link between an on-site entity and an entity on another side, keyed by an integer
' identity and carrying an optional grace-period expiry. Subclasses supply Direction and
' Ignorable; in GetSyncActions, Direction names the side whose object is inserted, updated or
' deleted, and the opposite side's object is the source. The actions are chosen from which objects
' are attached, whether a key exists and the grace-period state. The load builder maps ID and
' GracePeriodExpiry from rows, and the save builder writes GracePeriodExpiry and, for new rows,
' reads back the generated identity.
Imports System.Data.SqlClient

<DebuggerDisplay("ID = {ID}; OnSite DataKey = ({OnSiteDataKey.GetElementsValuesDebuggerDisplay}); Other DataKey = ({OtherDataKey.GetElementsValuesDebuggerDisplay})")>
Public MustInherit Class CsServiceReference(Of TOnSiteObject As BusinessEntityBase, TOtherObject As BusinessEntityBase)
    Inherits BusinessEntityBaseWithSavePattern

    Public Enum DirectionEnum
        OnSite
        Other
    End Enum

    Public Enum SyncActionEnum
        InsertObject
        UpdateObject
        DeleteObject
        IgnoreSourceObject
        SetGracePeriod
        RemoveGracePeriod
        InsertReference
        IgnoreReference
        UpdateReference
        DeleteReference
    End Enum

    ''' <summary>
    ''' Descriptor for ID, used to build the single-element data key and to map the identity column
    ''' when loading.
    ''' </summary>
    Public Shared ReadOnly IDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsServiceReference(Of TOnSiteObject, TOtherObject), Integer)(Function(r) r.ID)
    ''' <summary>
    ''' Cache for ID, filled lazily from the data key or by the identity read after the first save.
    ''' </summary>
    Private m_ID As Integer?

    Protected m_OnSiteDataKey As DataKey
    ''' <summary>
    ''' An attached object's own key wins over the stored key, so attaching an object changes what
    ''' this returns.
    ''' </summary>
    Public ReadOnly Property OnSiteDataKey As DataKey
        <DebuggerStepThrough>
        Get
            If Me.OnSiteObject Is Nothing Then
                Return m_OnSiteDataKey
            Else
                Return Me.OnSiteObject.DataKey
            End If
        End Get
    End Property
    Public MustOverride ReadOnly Property Direction As DirectionEnum

    Protected m_OtherDataKey As DataKey
    Public ReadOnly Property OtherDataKey As DataKey
        <DebuggerStepThrough>
        Get
            If Me.OtherObject Is Nothing Then
                Return m_OtherDataKey
            Else
                Return Me.OtherObject.DataKey
            End If
        End Get
    End Property
    ''' <summary>
    ''' The key holds only ID, so the ID getter must succeed: m_ID must be set or the data key
    ''' initialised, or it throws.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim k As New DataKey(Of Integer)()
        k.Element1 = k.GetNewElement(IDDescriptor, Me.ID)
        Return k
    End Function
    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public ReadOnly Property ID As Integer
        Get
            ' The value is read from the key once and cached, so later key changes are not seen.
            If Not Me.m_ID.HasValue Then
                If Not Me.IsDataKeyInitialised Then Throw New Exception(DATA_KEY_NOT_INITIALISED)
                Me.m_ID = Me.GetDataKey(Of Integer).Element1.Value
            End If
            Return Me.m_ID.Value
        End Get
    End Property

    Public Shared ReadOnly GracePeriodExpiryDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsServiceReference(Of TOnSiteObject, TOtherObject), Date?)(Function(r) r.GracePeriodExpiry)

    Private m_GracePeriodExpiry As Date?
    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, IsNullable:=True)>
    Public Property GracePeriodExpiry() As Date?
        <DebuggerStepThrough>
        Get
            Return Me.m_GracePeriodExpiry
        End Get
        Set(ByVal value As Date?)
            ' Nullable.Equals treats two Nothing values as equal, so change notifications fire
            ' only on a real change.
            If Not Nullable.Equals(value, Me.m_GracePeriodExpiry) Then
                Me.OnPropertyChanging()
                Me.m_GracePeriodExpiry = value
                Me.OnPropertyChanged(GracePeriodExpiryDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Clears both stored keys and both objects, so both key getters then return Nothing.
    ''' </summary>
    Public Overridable Sub Discard()
        Me.m_OnSiteDataKey = Nothing
        Me.OnSiteObject = Nothing

        Me.m_OtherDataKey = Nothing
        Me.OtherObject = Nothing
    End Sub

    Public Property OnSiteObject As TOnSiteObject
    Public Property OtherObject As TOtherObject

    Public ReadOnly Property Ignored As Boolean
        Get
            If Not Me.Ignorable Then Return False
            ' True when the key on the Direction side is Nothing, meaning no target was ever
            ' recorded.
            Dim o = If(Me.Direction = DirectionEnum.OnSite, Me.OnSiteDataKey, Me.OtherDataKey) Is Nothing
            Return o
        End Get
    End Property

    Public MustOverride ReadOnly Property Ignorable As Boolean

    ''' <summary>
    ''' Example with Direction OnSite and no OtherObject: a saved row with no expiry yields
    ''' SetGracePeriod; later, with the expiry still in the future, nothing; once it has passed,
    ''' DeleteObject and DeleteReference if OnSiteObject is attached.
    ''' </summary>
    Public Function GetSyncActions() As IEnumerable(Of SyncActionEnum)
        Dim o = If(Me.Direction = DirectionEnum.OnSite, Me.OtherObject, Me.OnSiteObject)
        Dim d = If(Me.Direction = DirectionEnum.OnSite, Me.OnSiteDataKey, Me.OtherDataKey)
        Dim m = If(Me.Direction = DirectionEnum.OnSite, Me.OnSiteObject, Me.OtherObject)

        ' Only a reference whose grace-period column was persisted can enter or wait in a grace
        ' period; otherwise deletion is immediate.
        Dim IsInDatabase = Me.IsPropertyPersisted(GracePeriodExpiryDescriptor)
        Dim IsInGracePeriod = Me.GracePeriodExpiry.HasValue
        ' Compared against local time, so the expiry must be stored in the same time basis.
        Dim IsInGracePeriodTimeUp = IsInGracePeriod AndAlso Me.GracePeriodExpiry.Value < DateTime.Now

        ' The source object is gone.
        If o Is Nothing Then
            If IsInDatabase Then
                If Not IsInGracePeriod Then
                    Return {SyncActionEnum.SetGracePeriod}
                ElseIf Not IsInGracePeriodTimeUp Then
                    Return Enumerable.Empty(Of SyncActionEnum)()
                End If
            End If

            ' Reached when the row is unsaved or the grace period has run out.
            If m Is Nothing Then
                Return {SyncActionEnum.DeleteReference}
            Else
                Return {SyncActionEnum.DeleteObject, SyncActionEnum.DeleteReference}
            End If

        ElseIf m IsNot Nothing Then
            ' Both sides are present, so the target is refreshed and any pending grace period is
            ' lifted.
            If IsInGracePeriod Then
                Return {SyncActionEnum.UpdateObject, SyncActionEnum.RemoveGracePeriod}
            Else
                Return {SyncActionEnum.UpdateObject}
            End If

        ElseIf Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
            ' A reference still Created has no saved row, so both the object and the reference
            ' are inserted.
            Return {SyncActionEnum.InsertObject, SyncActionEnum.InsertReference}
        ElseIf Not Me.Ignorable Then
            ' Source present, target missing and the reference cannot be ignored, so the target is
            ' recreated and the existing reference row is updated.
            If IsInGracePeriod Then
                Return {SyncActionEnum.InsertObject, SyncActionEnum.UpdateReference, SyncActionEnum.RemoveGracePeriod}
            Else
                Return {SyncActionEnum.InsertObject, SyncActionEnum.UpdateReference}
            End If
        Else
            ' An ignorable source with no recorded target key is skipped.
            If d Is Nothing Then
                Return {SyncActionEnum.IgnoreSourceObject}
            Else
                ' The same grace-period delay as for a missing source applies before the reference
                ' is marked ignored.
                If IsInDatabase Then
                    If Not IsInGracePeriod Then
                        Return {SyncActionEnum.SetGracePeriod}
                    ElseIf Not IsInGracePeriodTimeUp Then
                        Return Enumerable.Empty(Of SyncActionEnum)()
                    End If
                End If

                If IsInGracePeriod Then
                    Return {SyncActionEnum.IgnoreSourceObject, SyncActionEnum.IgnoreReference, SyncActionEnum.RemoveGracePeriod}
                Else
                    Return {SyncActionEnum.IgnoreSourceObject, SyncActionEnum.IgnoreReference}
                End If
            End If
        End If

    End Function

    Public Overridable Function IsUpdateRequired() As Boolean
        ' True only when both sides are attached; And evaluates both tests.
        Return Me.OnSiteObject IsNot Nothing And Me.OtherObject IsNot Nothing
    End Function

    ''' <summary>
    ''' Cuts to MaxLength and then trims, so the result can be shorter: "  abc" with MaxLength 4
    ''' gives "  ab", then "ab". Nothing stays Nothing.
    ''' </summary>
    Public Shared Function TruncateString(ByVal stringToTruncate As String, ByVal propertyDescriptor As BusinessEntityPropertyDescriptor) As String
        If propertyDescriptor Is Nothing Then Throw New ArgumentNullException("propertyDescriptor", "Value but be a BEPD instance.")

        Dim s As String

        If stringToTruncate Is Nothing Then
            s = Nothing
        Else
            s = Left(stringToTruncate, propertyDescriptor.MaxLength).Trim
        End If

        Return s
    End Function

    Overloads Protected Shared Function GetLoadBuilder(Of TServiceReference As {New, CsServiceReference(Of TOnSiteObject, TOtherObject)})() As SqlLoadBuilderWithContext(Of TServiceReference)
        Dim b = BusinessEntityBaseWithSavePattern.GetLoadBuilder(Of TServiceReference)()

        ' The factory creates an empty reference and the ID column becomes the key's only element.
        b.GetAndSetEntityFactory(Of Integer)(Function() New TServiceReference, False).AddDataKeyElement(Of Integer)(IDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
        b.AddColumn(GracePeriodExpiryDescriptor, Sub(r, valueFromDatabase) r.GracePeriodExpiry = valueFromDatabase)

        Return b.GetSelf
    End Function

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim b = MyBase.GetSaveBuilder()

        ' Only a Created reference gets the identity read, since only an insert generates a new
        ' ID.
        If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
            b.AddPostSaveFunction(Function(sqlConn As SqlConnection, sqlTrans As SqlTransaction) As Integer
                                      ' Reads the last identity value generated on this connection
                                      ' inside the same transaction, so ID is available after the
                                      ' save without a reload.
                                      Using cmd As New SqlCommand("SELECT @@IDENTITY", sqlConn, sqlTrans)
                                          ' Setting m_ID directly lets ID answer without an
                                          ' initialised data key.
                                          Me.m_ID = CInt(cmd.ExecuteScalar)
                                      End Using

                                      Return 0
                                  End Function)
        End If

        ' GracePeriodExpiry is written on every save, including Nothing.
        b.AddColumn(GracePeriodExpiryDescriptor, Me.GracePeriodExpiry)
        Return b.GetSelf
    End Function

    Protected Overloads Shared Function IsPropertyUsedInClass(
        ByVal propertyDescriptor As BusinessEntityPropertyDescriptor,
        ByVal intent As BusinessEntityBase.IsPropertyUsedIntentEnum) As Boolean

        ' The grace-period column is reported as unused for every intent, while all other
        ' descriptors go to the base rule.
        If propertyDescriptor Is GracePeriodExpiryDescriptor Then
            Return False

        Else
            Return BusinessEntityBaseWithSavePattern.IsPropertyUsedInClass(propertyDescriptor, intent)

        End If

    End Function

End Class
