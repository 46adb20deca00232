' Holds the settings of a numeric filter (a condition such as greater-than or between, one or two
' bound numbers, an inverting flag and display formatting) and applies them three ways: testing a
' value in memory, building a SQL condition for a column, and producing a readable description.
' Every property setter raises change notifications through the base class for its own descriptor.
' All setters but AllowBlank also raise one for FriendlyDescription, since that text is derived
' from the other settings. When Active is false, every value passes, the SQL builder returns
' Nothing and the description is Nothing. Serialise and Deserialise copy the state through a
' nested plain structure so XmlSerializer can turn it into a string and back.
Option Strict On

Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml.Serialization

Public Class NumberRangePickerState
    Inherits BusinessEntityBase

#Region "Public Shared Read-only Properties"

    ''' <summary>
    ''' Descriptors are built once from property lambdas and passed to OnPropertyChanged by the
    ''' setters; FriendlyDescriptionDescriptor is raised alongside each setting that the description
    ''' reads.
    ''' </summary>
    Public Shared ReadOnly ReverseDescriptor As BusinessEntityPropertyDescriptor = _
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of NumberRangePickerState, Boolean)(Function(s) s.Reverse)
    Public Shared ReadOnly PrimaryNumberDescriptor As BusinessEntityPropertyDescriptor = _
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of NumberRangePickerState, Decimal?)(Function(s) s.PrimaryNumber)
    Public Shared ReadOnly SecondaryNumberDescriptor As BusinessEntityPropertyDescriptor = _
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of NumberRangePickerState, Decimal?)(Function(s) s.SecondaryNumber)
    Public Shared ReadOnly NumberRangeConditionDescriptor As BusinessEntityPropertyDescriptor = _
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of NumberRangePickerState, NumberRangeTypeEnum)(Function(s) s.NumberRangeCondition)
    Public Shared ReadOnly ActiveDescriptor As BusinessEntityPropertyDescriptor = _
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of NumberRangePickerState, Boolean)(Function(s) s.Active)
    Public Shared ReadOnly FormatDescriptor As BusinessEntityPropertyDescriptor = _
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of NumberRangePickerState, String)(Function(s) s.Format)
    Public Shared ReadOnly DisplayAsPercentageDescriptor As BusinessEntityPropertyDescriptor = _
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of NumberRangePickerState, Boolean)(Function(s) s.DisplayAsPercentage)
    Public Shared ReadOnly AllowBlankDescriptor As BusinessEntityPropertyDescriptor = _
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of NumberRangePickerState, Boolean)(Function(s) s.AllowBlank)
    Public Shared ReadOnly FriendlyDescriptionDescriptor As BusinessEntityPropertyDescriptor = _
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of NumberRangePickerState, String)(Function(x) x.FriendlyDescription)

#End Region

    ''' <summary>
    ''' Between uses both numbers, Blank uses neither, and the other conditions compare against
    ''' PrimaryNumber only.
    ''' </summary>
    Public Enum NumberRangeTypeEnum
        GreaterThan
        LessThan
        Between
        EqualTo
        Blank
    End Enum

#Region "State Variable Declarations"

    Private m_Reverse As Boolean
    ''' <summary>
    ''' Nothing means no bound was entered; every comparison reads it as 0 through
    ''' GetValueOrDefault.
    ''' </summary>
    Private m_PrimaryNumber As Decimal?
    Private m_SecondaryNumber As Decimal?
    ''' <summary>
    ''' Starts as EqualTo rather than the enum's zero value, GreaterThan.
    ''' </summary>
    Private m_NumberRangeCondition As NumberRangeTypeEnum = NumberRangeTypeEnum.EqualTo
    Private m_Active As Boolean
    Private m_Format As String
    Private m_DisplayAsPercentage As Boolean
    Private m_AllowBlank As Boolean

#End Region

#Region "Properties"

    <BusinessEntityPropertyDescriptor()>
    Public Property Reverse() As Boolean
        Get
            Return m_Reverse
        End Get
        Set(value As Boolean)
            ' Comparing first means assigning the current value again raises no change
            ' notifications.
            If Not Equals(value, m_Reverse) Then
                OnPropertyChanging()
                m_Reverse = value
                OnPropertyChanged(ReverseDescriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
                OnPropertyChanged(FriendlyDescriptionDescriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public Property PrimaryNumber() As Decimal?
        Get
            Return m_PrimaryNumber
        End Get
        Set(value As Decimal?)
            If Not Equals(value, m_PrimaryNumber) Then
                OnPropertyChanging()
                m_PrimaryNumber = value
                OnPropertyChanged(PrimaryNumberDescriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
                OnPropertyChanged(FriendlyDescriptionDescriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
            End If
        End Set
    End Property
    <BusinessEntityPropertyDescriptor()>
    Public Property SecondaryNumber() As Decimal?
        Get
            Return m_SecondaryNumber
        End Get
        Set(value As Decimal?)
            If Not Equals(value, m_SecondaryNumber) Then
                OnPropertyChanging()
                m_SecondaryNumber = value
                OnPropertyChanged(SecondaryNumberDescriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
                OnPropertyChanged(FriendlyDescriptionDescriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public Property NumberRangeCondition() As NumberRangeTypeEnum
        Get
            Return m_NumberRangeCondition
        End Get
        Set(value As NumberRangeTypeEnum)
            ' Unlike the guarded setters, this one raises notifications on every assignment, even
            ' of the current value.
            OnPropertyChanging()
            m_NumberRangeCondition = value
            OnPropertyChanged(NumberRangeConditionDescriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
            OnPropertyChanged(FriendlyDescriptionDescriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
        End Set
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public Property Active() As Boolean
        <DebuggerStepThrough()>
        Get
            Return m_Active
        End Get
        Set(value As Boolean)
            If Not Equals(value, m_Active) Then
                OnPropertyChanging()
                m_Active = value
                OnPropertyChanged(ActiveDescriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
                OnPropertyChanged(FriendlyDescriptionDescriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Lower bound for Between, so the two numbers may be entered in either order. Blank numbers
    ''' compare as 0, but the nullable itself is returned. For example, Primary 10 and Secondary 5
    ''' give 5, while Primary Nothing and Secondary 5 return Primary (Nothing), which callers then
    ''' read as 0. When both are equal, Secondary is returned here and by BetweenMaxNumber.
    ''' </summary>
    Private ReadOnly Property BetweenMinNumber() As Decimal?
        Get
            If PrimaryNumber.GetValueOrDefault >= SecondaryNumber.GetValueOrDefault Then
                Return SecondaryNumber
            Else
                Return PrimaryNumber
            End If
        End Get
    End Property
    ''' <summary>
    ''' Upper bound for Between; for example, Primary 10 and Secondary 5 give 10.
    ''' </summary>
    Private ReadOnly Property BetweenMaxNumber() As Decimal?
        Get
            If PrimaryNumber.GetValueOrDefault <= SecondaryNumber.GetValueOrDefault Then
                Return SecondaryNumber
            Else
                Return PrimaryNumber
            End If
        End Get
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public Property Format() As String
        Get
            ' Percentage display overrides any stored format with the standard percent specifier,
            ' so 0.25 shows as 25 percent, with spacing and decimals set by the culture. m_Format
            ' is kept and returns once DisplayAsPercentage is cleared.
            If DisplayAsPercentage = True Then
                Return "P"
            Else
                Return m_Format
            End If
        End Get
        Set(value As String)
            OnPropertyChanging()
            m_Format = value
            OnPropertyChanged(FormatDescriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
            OnPropertyChanged(FriendlyDescriptionDescriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
        End Set
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public Property DisplayAsPercentage() As Boolean
        Get
            Return m_DisplayAsPercentage
        End Get
        Set(value As Boolean)
            OnPropertyChanging()
            m_DisplayAsPercentage = value
            OnPropertyChanged(DisplayAsPercentageDescriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
            OnPropertyChanged(FriendlyDescriptionDescriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
        End Set
    End Property

    ''' <summary>
    ''' FriendlyDescription does not read AllowBlank, so this setter raises no description change.
    ''' </summary>
    <BusinessEntityPropertyDescriptor()>
    Public Property AllowBlank() As Boolean
        Get
            Return m_AllowBlank
        End Get
        Set(value As Boolean)
            OnPropertyChanging()
            m_AllowBlank = value
            OnPropertyChanged(AllowBlankDescriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
        End Set
    End Property

#End Region

#Region "Functions"

    Public Shared Function Serialise(numberRangePickerState As NumberRangePickerState) As String
        If numberRangePickerState Is Nothing Then Throw New ArgumentNullException("numberRangePickerState", "The numberRangePickerState cannot be NULL.")
        ' The structure holds plain Decimals, so blank numbers are written as 0 and come back as 0
        ' rather than Nothing after a round trip. Format is read through its getter, so a
        ' percentage state stores "P".
        Dim serialiser As New NumberRangePickerStateXmlSerialiser With {.Active = numberRangePickerState.Active, _
                                                                        .Reverse = numberRangePickerState.Reverse, _
                                                                        .NumberRangeCondition = numberRangePickerState.NumberRangeCondition, _
                                                                        .PrimaryNumber = numberRangePickerState.PrimaryNumber.GetValueOrDefault() _
                                                                        , .SecondaryNumber = numberRangePickerState.SecondaryNumber.GetValueOrDefault() _
                                                                        , .Format = numberRangePickerState.Format, _
                                                                        .DisplayAsPercentage = numberRangePickerState.DisplayAsPercentage, _
                                                                        .AllowBlank = numberRangePickerState.AllowBlank}
        Dim xo As New XmlSerializer(GetType(NumberRangePickerStateXmlSerialiser))
        Using sw As New StringWriter()
            xo.Serialize(sw, serialiser)
            Return sw.ToString()
        End Using
    End Function

    Public Shared Function Deserialise(xmlString As String) As NumberRangePickerState
        ' Whitespace-only input is rejected up front; malformed XML instead surfaces as an
        ' exception from XmlSerializer.Deserialize.
        If String.IsNullOrWhiteSpace(xmlString) Then Throw New ArgumentNullException("xmlString", "The xmlString cannot be NULL or empty.")
        Dim serialiser As NumberRangePickerStateXmlSerialiser
        Dim xml As New XmlSerializer(GetType(NumberRangePickerStateXmlSerialiser))
        Using sr As New StringReader(xmlString)
            serialiser = DirectCast(xml.Deserialize(sr), NumberRangePickerStateXmlSerialiser)
        End Using

        ' Values go through the public setters, so building the object raises the same change
        ' notifications as editing it.
        Return New NumberRangePickerState With {.Active = serialiser.Active, _
                                                .Reverse = serialiser.Reverse, _
                                                .NumberRangeCondition = serialiser.NumberRangeCondition, _
                                                .PrimaryNumber = serialiser.PrimaryNumber, _
                                                .SecondaryNumber = serialiser.SecondaryNumber, _
                                                .Format = serialiser.Format, _
                                                .DisplayAsPercentage = serialiser.DisplayAsPercentage, _
                                                .AllowBlank = serialiser.AllowBlank}
    End Function

    Public Function IsValidNumber(valueToCheck As Decimal?) As Boolean
        ' An inactive filter accepts every value, including Nothing.
        If Not Active Then Return True

        Dim isValid As Boolean
        Select Case NumberRangeCondition
            Case NumberRangeTypeEnum.Between
                ' Both ends are exclusive: with numbers 10 and 5, the value 7 passes while 5 and
                ' 10 fail. Because HasValue is ANDed in, a Nothing value fails every condition
                ' except Blank.
                isValid = (valueToCheck.HasValue And valueToCheck.GetValueOrDefault > BetweenMinNumber.GetValueOrDefault And valueToCheck.GetValueOrDefault < BetweenMaxNumber.GetValueOrDefault)
            Case NumberRangeTypeEnum.EqualTo
                isValid = (valueToCheck.HasValue And valueToCheck.GetValueOrDefault = PrimaryNumber.GetValueOrDefault)
            Case NumberRangeTypeEnum.GreaterThan
                isValid = (valueToCheck.HasValue And valueToCheck.GetValueOrDefault > PrimaryNumber.GetValueOrDefault)
            Case NumberRangeTypeEnum.LessThan
                isValid = (valueToCheck.HasValue And valueToCheck.GetValueOrDefault < PrimaryNumber.GetValueOrDefault)
            Case NumberRangeTypeEnum.Blank
                isValid = (Not valueToCheck.HasValue)
        End Select

        ' Reverse inverts the final result, so a reversed Blank accepts any value that is present
        ' and rejects Nothing.
        If Reverse Then Return Not isValid Else Return isValid
    End Function

    Public Function GetSqlNumberQuery(columnName As String) As SqlStringWithParameters
        ' Nothing here means the caller should add no filter for this column.
        If Not Active Then Return Nothing

        Dim sqlStringWithParameters As New SqlStringWithParameters
        Select Case NumberRangeCondition
            Case NumberRangeTypeEnum.Between
                If Reverse Then
                    ' InvariantCulture keeps the decimal separator a dot whatever the current
                    ' culture, so 2.5 stays 2.5 rather than 2,5. Bounds are written into the
                    ' string as literals, and no parameters are added to the result.
                    sqlStringWithParameters.SqlString = String.Format(CultureInfo.InvariantCulture, "(NOT ({0} > {1} AND {0} < {2}))", columnName, BetweenMinNumber.GetValueOrDefault, BetweenMaxNumber.GetValueOrDefault)
                Else
                    sqlStringWithParameters.SqlString = String.Format(CultureInfo.InvariantCulture, "({0} > {1} AND {0} < {2})", columnName, BetweenMinNumber.GetValueOrDefault, BetweenMaxNumber.GetValueOrDefault)
                End If
            Case NumberRangeTypeEnum.Blank
                If Reverse Then
                    ' No numbers appear in the Blank conditions, so no culture is passed.
                    sqlStringWithParameters.SqlString = String.Format("({0} IS NOT NULL)", columnName)
                Else
                    sqlStringWithParameters.SqlString = String.Format("({0} IS NULL)", columnName)
                End If
            Case NumberRangeTypeEnum.EqualTo
                If Reverse Then
                    sqlStringWithParameters.SqlString = String.Format(CultureInfo.InvariantCulture, "({0} != {1})", columnName, PrimaryNumber.GetValueOrDefault)
                Else
                    sqlStringWithParameters.SqlString = String.Format(CultureInfo.InvariantCulture, "({0} = {1})", columnName, PrimaryNumber.GetValueOrDefault)
                End If
            Case NumberRangeTypeEnum.GreaterThan
                If Reverse Then
                    ' !> means not greater than and !< means not less than, the reversed forms of
                    ' > and <.
                    sqlStringWithParameters.SqlString = String.Format(CultureInfo.InvariantCulture, "({0} !> {1})", columnName, PrimaryNumber.GetValueOrDefault)
                Else
                    sqlStringWithParameters.SqlString = String.Format(CultureInfo.InvariantCulture, "({0} > {1})", columnName, PrimaryNumber.GetValueOrDefault)
                End If
            Case NumberRangeTypeEnum.LessThan
                If Reverse Then
                    sqlStringWithParameters.SqlString = String.Format(CultureInfo.InvariantCulture, "({0} !< {1})", columnName, PrimaryNumber.GetValueOrDefault)
                Else
                    sqlStringWithParameters.SqlString = String.Format(CultureInfo.InvariantCulture, "({0} < {1})", columnName, PrimaryNumber.GetValueOrDefault)
                End If
        End Select

        Return sqlStringWithParameters
    End Function

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property FriendlyDescription() As String
        Get
            ' Inactive filters have no description, matching IsValidNumber and GetSqlNumberQuery.
            If Not Active Then Return Nothing
            Dim sb As New StringBuilder

            If Reverse Then sb.Append("Not ")

            Select Case NumberRangeCondition
                Case NumberRangeTypeEnum.Blank
                    sb.Append("Blank")
                Case NumberRangeTypeEnum.Between
                    ' Placeholders are filled in after the condition is chosen, so one replacement
                    ' step below serves every case.
                    sb.Append("Between <PrimaryNumber> and <SecondaryNumber>")
                Case NumberRangeTypeEnum.EqualTo
                    sb.Append("Equal To <PrimaryNumber>")
                Case NumberRangeTypeEnum.GreaterThan
                    sb.Append("Greater Than <PrimaryNumber>")
                Case NumberRangeTypeEnum.LessThan
                    sb.Append("Less Than <PrimaryNumber>")
            End Select

            ' Assigning 0 goes through the property setters, so reading the description turns a
            ' blank number into 0 and raises change notifications for it and for
            ' FriendlyDescription itself.
            If Not PrimaryNumber.HasValue Then PrimaryNumber = 0
            If Not SecondaryNumber.HasValue Then SecondaryNumber = 0

            ' Numbers are formatted with Format under the current culture. For example, a reversed
            ' GreaterThan with Primary 5 and Format "N2" gives "Not Greater Than 5.00" under an
            ' English culture, and a Nothing Format gives default general formatting.
            sb.Replace("<PrimaryNumber>", PrimaryNumber.Value.ToString(Format))
            sb.Replace("<SecondaryNumber>", SecondaryNumber.Value.ToString(Format))

            Return sb.ToString
        End Get
    End Property

#End Region

#Region "Nested Types"

    ''' <summary>
    ''' Plain public fields for XmlSerializer to write as elements; the numbers are non-nullable,
    ''' which is why Serialise maps Nothing to 0.
    ''' </summary>
    Public Structure NumberRangePickerStateXmlSerialiser
        Public Active As Boolean
        Public Reverse As Boolean
        Public NumberRangeCondition As NumberRangeTypeEnum
        Public PrimaryNumber As Decimal
        Public SecondaryNumber As Decimal
        Public Format As String
        Public DisplayAsPercentage As Boolean
        Public AllowBlank As Boolean
    End Structure

#End Region

End Class
