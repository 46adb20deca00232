' Provides the abstract base for business entities: it keeps per-property error and warning
' messages, and rolls up problems from child collections. It also records which database-backed
' properties changed, and holds a bit-flag state that tells whether the entity is created,
' persisted, modified, loading, reloading or saving. The nested SqlLoadBuilder builds a SELECT
' from registered property setters and reads the rows. It either creates entities or refreshes
' existing ones found through a key lookup, and moves each one through BeginLoadEntity or
' BeginReloadEntity and then EndLoadEntity. Changes reported through OnPropertyChanged decide
' PersistenceState and which properties a reload may overwrite. The validation helpers write
' through SetError and SetWarning, and the permission helpers either defer to a per-type
' PermissionRetriever or evaluate cached PermissionToken attributes.
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Collections.Concurrent
Imports System.Text
Imports System.Reflection
Imports System.Linq.Expressions

''' <summary>
''' All changes to the properties of Business Objects should set the PersistenceState of the Business Object to Modified
'''      else the object will not be synchronised with the database nor with other devices
''' </summary>
<DebuggerDisplay("Alias = {GetAlias}, PersistenceState = {PersistenceState}, IsLoading = {IsLoading}, IsSaving = {IsSaving}, IsReloading = {IsReloading}")>
Public MustInherit Class BusinessEntityBase
    Implements IDataErrorInfo, IDataWarningInfo, IPersistenceState, INotifyPropertyChanging, INotifyPropertyChanged, IAlias, IDataKey
#Region " IDataKey implementation"
    Protected Const DATA_KEY_NOT_INITIALISED As String = "DataKey has not been initialised."
    ''' <summary>
    ''' Backing field for DataKey. The public getter fills it on first read, but the generic
    ''' GetDataKey overloads read it directly and never create it.
    ''' </summary>
    Private m_DataKey As DataKey
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property DataKey As DataKey Implements IDataKey.DataKey
        Get
            ' Lazily creates the key on first read. The base GetNewDataKey throws
            ' NotSupportedException, so reading DataKey on a type that neither overrides
            ' GetNewDataKey nor had a key assigned fails here.
            If m_DataKey Is Nothing Then m_DataKey = GetNewDataKey()
            Return m_DataKey
        End Get
        Set(value As DataKey)
            ' Assigning Nothing makes the next read call GetNewDataKey again.
            m_DataKey = value
        End Set
    End Property
    ''' <summary>
    ''' Derived entities override this to build their own key shape. The default throws, naming the
    ''' runtime type in the message.
    ''' </summary>
    Protected Overridable Function GetNewDataKey() As DataKey
        Throw New NotSupportedException(Me.GetType().Name & " does not support GetNewDataKey.")
    End Function
    ''' <summary>
    ''' Returns Nothing when no key has been created yet, because it skips the lazy getter.
    ''' DirectCast throws InvalidCastException when the stored key has different element types or a
    ''' different element count. For example, a key stored as DataKey(Of Integer) and read through
    ''' GetDataKey(Of Integer, String) throws.
    ''' </summary>
    Protected Function GetDataKey(Of TElement1)() As DataKey(Of TElement1)
        Return DirectCast(Me.m_DataKey, DataKey(Of TElement1))
    End Function
    ''' <summary>
    ''' Same rules as the one-element overload: reads the raw field, returns Nothing when unset, and
    ''' throws on a shape mismatch.
    ''' </summary>
    Protected Function GetDataKey(Of TElement1, TElement2)() As DataKey(Of TElement1, TElement2)
        Return DirectCast(Me.m_DataKey, DataKey(Of TElement1, TElement2))
    End Function
    ''' <summary>
    ''' Same rules as the other overloads, for a three-element key.
    ''' </summary>
    Protected Function GetDataKey(Of TElement1, TElement2, TElement3)() As DataKey(Of TElement1, TElement2, TElement3)
        Return DirectCast(Me.m_DataKey, DataKey(Of TElement1, TElement2, TElement3))
    End Function
    ''' <summary>
    ''' Lets callers test for a key without going through DataKey, whose getter may call the
    ''' throwing default GetNewDataKey.
    ''' </summary>
    Protected Function IsDataKeyInitialised() As Boolean
        Return Me.m_DataKey IsNot Nothing
    End Function
#End Region
#Region "IUniqueIdentified"
    ''' <summary>
    ''' Default alias is ToString; the DebuggerDisplay attribute on the class shows this value.
    ''' </summary>
    Public Overridable Function GetAlias() As String Implements IAlias.GetAlias
        Return Me.ToString()
    End Function
#End Region
    ''' <summary>
    ''' Both dictionaries stay Nothing until SetProblem first stores a message, so every reader
    ''' checks for Nothing before use. Each holds at most one message per descriptor.
    ''' </summary>
    Private m_Errors As Dictionary(Of BusinessEntityPropertyDescriptor, String)
    Private m_Warnings As Dictionary(Of BusinessEntityPropertyDescriptor, String)
    ''' <summary>
    ''' One tab per nesting level, used by the verbose problem reports and by the load log text in
    ''' SqlLoadBuilder.
    ''' </summary>
    Protected Const VERBOSE_PROBLEM_INDENTATION As String = vbTab
#Region "Errors"
#Region "HasError Property"
    ''' <summary>
    ''' True when this property has its own error, or when a child collection registered under the
    ''' same descriptor instance contains an entity with errors.
    ''' </summary>
    Public Function HasError(propertyDescriptor As BusinessEntityPropertyDescriptor) As Boolean
        Return HasProblem(propertyDescriptor, m_Errors, GetSubCollectionPropertiesWithErrors)
    End Function
#End Region
#Region "HasErrors Property"
    ''' <summary>
    ''' Nothing is cached: each read calls GetDataValidationSubCollections and then HasErrors on
    ''' every child, so the cost grows with the size of the entity tree. Because it is overridable,
    ''' a child's override also changes whether its parent reports errors.
    ''' </summary>
    Public Overridable ReadOnly Property HasErrors As Boolean
        Get
            Return HasProblems(m_Errors, GetSubCollectionPropertiesWithErrors)
        End Get
    End Property
#End Region
#Region "Error Proeprty"
    ''' <summary>
    ''' IDataErrorInfo summary. It lists the friendly names of properties with their own errors and
    ''' of child collections holding erroneous entities, and returns an empty string when there are
    ''' none.
    ''' </summary>
    ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return Me.GetProblem(Me.m_Errors, Me.GetSubCollectionPropertiesWithErrors, "an error")
        End Get
    End Property
    ''' <summary>
    ''' IDataErrorInfo per-column lookup by descriptor Name, ordinal and case-sensitive. It returns
    ''' Nothing rather than an empty string when the property has no message, and ignores child
    ''' collections.
    ''' </summary>
    Default ReadOnly Property Item(propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            Return GetProblem(Me.m_Errors, propertyName)
        End Get
    End Property
#End Region
#Region "GetVerboseError Method"
    ''' <summary>
    ''' Passes accessor lambdas so that GetVerboseProblem can walk errors and warnings with one
    ''' routine. The lambdas take the entity as a parameter, so they can read the private m_Errors
    ''' of nested entities as well as this one.
    ''' </summary>
    Public Overridable Function GetVerboseError(Optional indentation As Integer = 0) As StringBuilder
        Return GetVerboseProblem(Function(businessEntity) businessEntity.m_Errors, Function(businessEntity) businessEntity.GetSubCollectionPropertiesWithErrors(), "errors", indentation)
    End Function
    ''' <summary>
    ''' Pairs each child collection that contains at least one entity whose HasErrors is True with
    ''' its descriptor.
    ''' </summary>
    Private Function GetSubCollectionPropertiesWithErrors() As List(Of Tuple(Of BusinessEntityPropertyDescriptor, IEnumerable(Of BusinessEntityBase)))
        Return GetSubCollectionPropertiesWithProblems(Function(entity) entity.HasErrors)
    End Function
#End Region
#Region "SetError Method"
    ''' <summary>
    ''' A Nothing or empty message removes the error for this descriptor rather than storing a blank
    ''' entry.
    ''' </summary>
    Protected Sub SetError(propertyDescriptor As BusinessEntityPropertyDescriptor, errorMessage As String)
        SetProblem(Me.m_Errors, propertyDescriptor, errorMessage)
    End Sub
#End Region
#End Region
#Region "Warnings"
#Region "HasWarning Property"
    ''' <summary>
    ''' Warning counterpart of HasError: the entity's own warning or a child collection under the
    ''' same descriptor instance with warnings.
    ''' </summary>
    Public Function HasWarning(propertyDescriptor As BusinessEntityPropertyDescriptor) As Boolean
        Return HasProblem(propertyDescriptor, m_Warnings, GetSubCollectionPropertiesWithWarnings)
    End Function
    ''' <summary>
    ''' Overridable in the same way as HasErrors; the parent's warning roll-up calls this on each
    ''' child, so an override also changes what the parent reports.
    ''' </summary>
    Public Overridable Function HasWarnings() As Boolean
        Return HasProblems(m_Warnings, GetSubCollectionPropertiesWithWarnings)
    End Function
#End Region
#Region "Warning Property"
    ''' <summary>
    ''' IDataWarningInfo summary with the same format as Error, using the word "a warning"; empty
    ''' string when nothing is flagged.
    ''' </summary>
    Public Function GetWarning() As String Implements IDataWarningInfo.GetWarning
        Return Me.GetProblem(Me.m_Warnings, Me.GetSubCollectionPropertiesWithWarnings, "a warning")
    End Function
    ''' <summary>
    ''' Own warning for the named property only, or Nothing when there is none.
    ''' </summary>
    Public Function GetWarning(propertyName As String) As String Implements IDataWarningInfo.GetWarning
        Return GetProblem(m_Warnings, propertyName)
    End Function
#End Region
#Region "GetVerboseWarning Method"
    ''' <summary>
    ''' Builds the indented multi-line warning report; see GetVerboseProblem for the layout.
    ''' </summary>
    Public Overridable Function GetVerboseWarning(Optional indentation As Integer = 0) As StringBuilder
        Return GetVerboseProblem(Function(businessEntity) businessEntity.m_Warnings, Function(businessEntity) businessEntity.GetSubCollectionPropertiesWithWarnings(), "warnings", indentation)
    End Function
#End Region
#Region "SetWarning Method"
    ''' <summary>
    ''' As with SetError, an empty or Nothing message clears the stored warning for the descriptor.
    ''' </summary>
    Protected Sub SetWarning(propertyDescriptor As BusinessEntityPropertyDescriptor, warningMessage As String)
        SetProblem(Me.m_Warnings, propertyDescriptor, warningMessage)
    End Sub
#End Region
    ''' <summary>
    ''' Selects the child collections in which some entity reports HasWarnings.
    ''' </summary>
    Private Function GetSubCollectionPropertiesWithWarnings() As List(Of Tuple(Of BusinessEntityPropertyDescriptor, IEnumerable(Of BusinessEntityBase)))
        Return GetSubCollectionPropertiesWithProblems(Function(entity) entity.HasWarnings)
    End Function
#End Region
#Region "GetDataValidationSubCollections Method"
    ''' <summary>
    ''' Returns all the sub-entities of this entity that should be checked for Warnings and Errors.
    ''' </summary>
    ''' <returns></returns>
    Protected Overridable Function GetDataValidationSubCollections() As IEnumerable(Of Tuple(Of BusinessEntityPropertyDescriptor, IEnumerable(Of BusinessEntityBase)))
        ' With no override, an entity reports only its own property problems and the roll-up
        ' helpers find no children.
        Return Enumerable.Empty(Of Tuple(Of BusinessEntityPropertyDescriptor, IEnumerable(Of BusinessEntityBase)))
    End Function
#End Region
#Region "Email Validation"
    ''' <summary>
    ''' Chooses how a malformed e-mail address is reported: as an error, as a warning, or not at
    ''' all. The string length and required checks still run under IgnoreValidation.
    ''' </summary>
    Public Enum EmailValidationRuleEnum
        ValidateAsError = 0
        ValidateAsWarning = 1
        IgnoreValidation = 2
    End Enum
    ''' <summary>
    ''' Returns the EmailValidationRuleEnum that should be used to validate the Email properties of this BusinessEntity.
    ''' This can be overridden at the business entity level as well as per Property than invokes either ValidateSingleEmailProperty or ValidateMultipleEmailProperty
    ''' </summary>
    ''' <returns></returns>
    Protected Overridable Function GetEmailValidationRule() As EmailValidationRuleEnum
        ' Entity-wide default, used whenever ValidateSingleEmailProperty or
        ' ValidateMultipleEmailProperty receives no explicit rule.
        Return EmailValidationRuleEnum.ValidateAsError
    End Function
#End Region
#Region "HasProblem Method"
    ''' <summary>
    ''' Own problems are matched with the dictionary's key comparison, but child collections are
    ''' matched only by reference (Is) to the descriptor instance.
    ''' </summary>
    Private Function HasProblem(propertyDescriptor As BusinessEntityPropertyDescriptor, problemCollection As Dictionary(Of BusinessEntityPropertyDescriptor, String), problemSubCollections As List(Of Tuple(Of BusinessEntityPropertyDescriptor, IEnumerable(Of BusinessEntityBase)))) As Boolean
        Return (problemCollection IsNot Nothing AndAlso problemCollection.ContainsKey(propertyDescriptor)) OrElse problemSubCollections.Any(Function(values) values.Item1 Is propertyDescriptor)
    End Function
#End Region
#Region "HasProblems Method"
    ''' <summary>
    ''' Any own message or any child collection with problems makes this True; a Nothing dictionary
    ''' counts as no own problems.
    ''' </summary>
    Private Function HasProblems(problemCollection As Dictionary(Of BusinessEntityPropertyDescriptor, String), problemSubCollections As List(Of Tuple(Of BusinessEntityPropertyDescriptor, IEnumerable(Of BusinessEntityBase)))) As Boolean
        Return (problemCollection IsNot Nothing AndAlso problemCollection.Any) OrElse problemSubCollections.Any
    End Function
#End Region
#Region "GetProblem Method (By Property)"
    Private Function GetProblem(problemCollection As Dictionary(Of BusinessEntityPropertyDescriptor, String), propertyName As String) As String
        ' When no key has that name, FirstOrDefault returns a default KeyValuePair whose Value is
        ' Nothing, so the result is Nothing.
        Return If(problemCollection Is Nothing, Nothing, problemCollection.FirstOrDefault(Function(propertyAndProblem) String.Equals(propertyAndProblem.Key.Name, propertyName)).Value)
    End Function
#End Region
#Region "GetProblem Method (Properties With Problems and List Of Entities With Problems)"
    ''' <summary>
    ''' Builds the IDataErrorInfo-style summary from the names of own problem properties plus the
    ''' descriptors of child collections that contain problems.
    ''' </summary>
    Private Function GetProblem(problemCollection As Dictionary(Of BusinessEntityPropertyDescriptor, String), problemSubCollections As List(Of Tuple(Of BusinessEntityPropertyDescriptor, IEnumerable(Of BusinessEntityBase))),
                                problemType As String) As String
        Dim problemPropertyDescriptors As IEnumerable(Of BusinessEntityPropertyDescriptor)
        If problemCollection IsNot Nothing Then
            problemPropertyDescriptors = problemCollection.Select(Function(s) s.Key)
        Else
            problemPropertyDescriptors = Enumerable.Empty(Of BusinessEntityPropertyDescriptor)
        End If

        Dim subCollectionPropertyDescriptors As IEnumerable(Of BusinessEntityPropertyDescriptor) = problemSubCollections.Select(Function(values) values.Item1)
        ' Union drops duplicates, so a descriptor with both its own message and a problem child
        ' collection is listed once.
        Dim allPropertyDescriptors As List(Of BusinessEntityPropertyDescriptor) = problemPropertyDescriptors.Union(subCollectionPropertyDescriptors).ToList

        ' An empty string is what IDataErrorInfo consumers treat as "no error".
        If Not allPropertyDescriptors.Any Then Return String.Empty

        ' For example, own errors on properties named Name and Phone with problemType "an error"
        ' give "These properties contain an error: Name, Phone", joined by the
        ' ToCommaSeperatedString extension.
        Return "These properties contain " & problemType & ": " & allPropertyDescriptors.ToCommaSeperatedString(Function(pd) pd.FriendlyName)
    End Function
#End Region
#Region "GetVerboseProblem (Show warning errors of property and each Entity of problem SubCollections)"
    ''' <summary>
    ''' Recursive report writer. With indentation 0, this entity's own lines and child headers get
    ''' one tab. Each nested entity is called with indentation 2, so its own lines get three tabs,
    ''' and its grandchildren get five.
    ''' </summary>
    Private Function GetVerboseProblem(getProblemCollectionFunction As System.Func(Of BusinessEntityBase, Dictionary(Of BusinessEntityPropertyDescriptor, String)),
                                       getProblemSubCollectionsFunction As System.Func(Of BusinessEntityBase, List(Of Tuple(Of BusinessEntityPropertyDescriptor, IEnumerable(Of BusinessEntityBase)))), problemType As String, Optional indentation As Integer = 0) As StringBuilder
        Dim problemCollection As Dictionary(Of BusinessEntityPropertyDescriptor, String) = getProblemCollectionFunction.Invoke(Me)
        Dim problemSubCollections As List(Of Tuple(Of BusinessEntityPropertyDescriptor, IEnumerable(Of BusinessEntityBase))) = getProblemSubCollectionsFunction.Invoke(Me)

        Dim sb As New StringBuilder(64)
        ' An entity with no problems returns an empty builder, and its parent's loop skips it for
        ' the same reason.
        If HasProblems(problemCollection, problemSubCollections) Then
            Dim currentIndentation As String = StringExtensions.Repeat(VERBOSE_PROBLEM_INDENTATION, indentation)
            Dim nestedIndentation As String = StringExtensions.Repeat(VERBOSE_PROBLEM_INDENTATION, indentation + 1)

            If problemCollection IsNot Nothing Then
                ' Sorted by friendly name so the report order does not depend on dictionary
                ' insertion order.
                For Each propertyAndProblem As KeyValuePair(Of BusinessEntityPropertyDescriptor, String) In problemCollection.OrderBy(Function(kvp) kvp.Key.FriendlyName)
                    sb.Append(nestedIndentation).Append("- ").Append(propertyAndProblem.Key.FriendlyName).Append(": ").AppendLine(propertyAndProblem.Value)
                Next
            End If
            ' The locals are reassigned inside this loop, but OrderBy already holds the original
            ' list, so the outer iteration is unaffected.
            For Each NestedEntities As Tuple(Of BusinessEntityPropertyDescriptor, IEnumerable(Of BusinessEntityBase)) In problemSubCollections.OrderBy(Function(sci) sci.Item1.FriendlyName)
                sb.AppendLine()
                sb.Append(nestedIndentation).Append("- ").Append(NestedEntities.Item1.FriendlyName).Append(" have ").Append(problemType).AppendLine(":")
                For Each nestedBusinessEntity As BusinessEntityBase In NestedEntities.Item2
                    problemCollection = getProblemCollectionFunction.Invoke(nestedBusinessEntity)
                    problemSubCollections = getProblemSubCollectionsFunction.Invoke(nestedBusinessEntity)

                    ' Children without problems of this kind are left out of the report, even
                    ' though their collection header has been written.
                    If nestedBusinessEntity.HasProblems(problemCollection, problemSubCollections) Then
                        sb.AppendLine()
                        ' Called on the child so that the accessor lambdas read the child's own
                        ' dictionaries and sub-collections.
                        sb.Append(nestedBusinessEntity.GetVerboseProblem(getProblemCollectionFunction, getProblemSubCollectionsFunction, problemType, indentation + 2).ToString())
                    End If
                Next
            Next
        End If

        Return sb
    End Function
#End Region
#Region "SetProblem Method"
    ''' <summary>
    ''' ByRef is needed because the dictionary is created lazily; passing the field itself lets the
    ''' new instance land in m_Errors or m_Warnings.
    ''' </summary>
    Private Sub SetProblem(ByRef problemCollection As Dictionary(Of BusinessEntityPropertyDescriptor, String), propertyDescriptor As BusinessEntityPropertyDescriptor, problemMessage As String)
        If String.IsNullOrEmpty(problemMessage) Then
            ' Clearing on a Nothing dictionary is a no-op, so validators can always call SetError
            ' or SetWarning with a Nothing message.
            If problemCollection IsNot Nothing Then problemCollection.Remove(propertyDescriptor)
        Else
            ' Small initial capacity, since most entities carry only a few messages at once.
            If problemCollection Is Nothing Then problemCollection = New Dictionary(Of BusinessEntityPropertyDescriptor, String)(2)
            ' Indexer assignment replaces an earlier message for the same descriptor instead of
            ' throwing on a duplicate key.
            problemCollection(propertyDescriptor) = problemMessage
        End If
    End Sub
#End Region
#Region "GetSubCollectionPropertiesWithProblems Method"
    Private Function GetSubCollectionPropertiesWithProblems(entityProblemFunction As Func(Of BusinessEntityBase, Boolean)) As List(Of Tuple(Of BusinessEntityPropertyDescriptor, IEnumerable(Of BusinessEntityBase)))
        ' Skips pairs whose collection is Nothing; Any stops at the first child with a problem.
        ' The list is materialised so callers can enumerate it twice.
        Return GetDataValidationSubCollections().Where(Function(s) s.Item2 IsNot Nothing AndAlso s.Item2.Any(entityProblemFunction)).ToList
    End Function
#End Region
#Region "Validate"
#Region "Validate Method (Call Validate Data Methods)"
    ''' <summary>
    ''' Performs the following data validation: Nullable, String and Email Validation.
    ''' </summary>
    Public Overridable Sub Validate()
    End Sub
#End Region
#Region "Validate Data Methods"
    ''' <summary>
    ''' Validates the string requirements of the BusinessEntityPropertyDescriptor as well as the ABN format and checksum.
    ''' </summary>
    Protected Sub ValidateAbnProperty(propertyDescriptor As BusinessEntityPropertyDescriptor, abnToValidate As String, Optional verifyABN As Boolean = True, Optional abnDisplayAlias As String = Nothing)
        ' Applies the descriptor's length and required rules first, which resets this descriptor's
        ' messages when the property is persisted. The format and checksum checks below run only
        ' on a non-empty value.
        ValidateStringProperty(propertyDescriptor, abnToValidate)

        ' An empty ABN is left to the required check in ValidateStringProperty. The format and
        ' checksum are skipped entirely for entities synchronised by SapEcmZaldatec.
        If Not String.IsNullOrEmpty(abnToValidate) AndAlso Not Me.SynchronisedByGateway.Contains(GatewayApplicationEnum.SapEcmZaldatec) Then
            ' With verifyABN False, only the string rules from ValidateStringProperty apply.
            If verifyABN Then
                ' The message uses the supplied alias or the raw descriptor Name, not
                ' TooltipFriendlyName as the other validators do.
                Dim propertyDisplayAlias As String = If(abnDisplayAlias, propertyDescriptor.Name)
                ' Skipped when the string rules already produced an error. The value must be
                ' exactly eleven digits grouped 2-3-3-3 and separated by single spaces, so the
                ' same digits without spaces fail here.
                If Not Me.HasError(propertyDescriptor) AndAlso Not Regex.IsMatch(abnToValidate, "^[0-9]{2} [0-9]{3} [0-9]{3} [0-9]{3}$") Then
                    Me.SetError(propertyDescriptor, propertyDisplayAlias & " must match the pattern ""## ### ### ###"".")
                End If

                ' Reached with no error only after the pattern has passed, which guarantees
                ' exactly eleven digits, so Integer.Parse cannot fail and every index in weights
                ' has a matching digit.
                If Not Me.HasError(propertyDescriptor) Then
                    ' One weight per digit position, applied left to right.
                    Dim weights() As Integer = New Integer() {10, 1, 3, 5, 7, 9, 11, 13, 15, 17, 19}
                    Dim digits As List(Of Integer) = abnToValidate.Where(Function(c) c <> " ").Select(Function(c) Integer.Parse(c)).ToList

                    Dim sum As Integer = 0
                    For i As Integer = 0 To weights.Length - 1
                        sum += digits(i) * weights(i)
                    Next
                    ' Subtracting 10 after weighting the first digit by 10 is the same as
                    ' subtracting one from the first digit before weighting. For example, "10 000
                    ' 000 000" gives 10, minus 10 is 0, which passes; "11 000 000 000" gives 11,
                    ' minus 10 is 1, which fails.
                    sum -= 10

                    ' The adjusted weighted sum must be a multiple of 89 to pass; otherwise the
                    ' generic "Please enter a valid" error is stored.
                    If sum Mod 89 <> 0 Then
                        Me.SetError(propertyDescriptor, "Please enter a valid " & propertyDisplayAlias & ".")
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Checks a nullable date against the descriptor's requirement and its inclusive MinDate and
    ''' MaxDate bounds.
    ''' </summary>
    Protected Sub ValidateDateProperty(propertyDescriptor As BusinessEntityPropertyDescriptor, dateToValidate As Date?)
        ' Throws for a misconfigured descriptor, even when the value is empty or the property is
        ' not persisted.
        If propertyDescriptor.MinDate > propertyDescriptor.MaxDate Then Throw New ArgumentOutOfRangeException("MinDate", "MinDate is greater than MaxDate.")

        Dim errorString As String = Nothing
        Dim warningString As String = Nothing

        ' For a property that is not persisted, both strings stay Nothing, so the calls at the end
        ' clear any earlier messages.
        If Me.IsPropertyPersisted(propertyDescriptor) Then
            If Not dateToValidate.HasValue Then
                ValidatePropertyValidationRequirement(propertyDescriptor, True, errorString, warningString)
            Else
                ' Bounds are inclusive: a date equal to MaxDate or MinDate produces no error.
                If dateToValidate > propertyDescriptor.MaxDate Then
                    errorString = propertyDescriptor.TooltipFriendlyName & " cannot be greater than " & propertyDescriptor.MaxDate.ToShortDateString & "."
                ElseIf dateToValidate < propertyDescriptor.MinDate Then
                    errorString = propertyDescriptor.TooltipFriendlyName & " cannot be less than " & propertyDescriptor.MinDate.ToShortDateString & "."
                End If
            End If
        End If

        ' Always writes both slots, so a value that has become valid removes the old error and
        ' warning.
        SetError(propertyDescriptor, errorString)
        SetWarning(propertyDescriptor, warningString)
    End Sub
    ''' <summary>
    ''' Validates against the BusinessEntityPropertyDescriptor information, i.e. Required, Minimum/Maximum value (based on Scale).
    ''' </summary>
    Protected Sub ValidateDecimalProperty(propertyDescriptor As BusinessEntityPropertyDescriptor, decimalToValidate As Decimal?, Optional isPercentage As Boolean = False)
        ' Checks a nullable decimal against the requirement and the descriptor's MinDecimal and
        ' MaxDecimal bounds, which are inclusive.
        Dim errorString As String = Nothing
        Dim warningString As String = Nothing
        If Me.IsPropertyPersisted(propertyDescriptor) Then
            If Not decimalToValidate.HasValue Then
                Me.ValidatePropertyValidationRequirement(propertyDescriptor, True, errorString, warningString)
            ElseIf decimalToValidate < propertyDescriptor.MinDecimal Or decimalToValidate > propertyDescriptor.MaxDecimal Then
                ' For a percentage with Scale 4 the format is "P2", so 0.125 appears as a
                ' percentage with two decimals. Math.Max keeps the precision from going negative
                ' when Scale is below 2. Otherwise Scale 2 gives "N2".
                Dim errorStringFormat As String = If(isPercentage, "P" & Math.Max(propertyDescriptor.Scale - 2, 0).ToString, "N" & propertyDescriptor.Scale)
                errorString = "{0} must be between {1:" & errorStringFormat & "} and {2:" & errorStringFormat & "}."
                errorString = String.Format(errorString, propertyDescriptor.TooltipFriendlyName, propertyDescriptor.MinDecimal, propertyDescriptor.MaxDecimal)
            End If
        End If

        ' Writing Nothing here clears stale messages once the value is valid or the property is
        ' not persisted.
        Me.SetError(propertyDescriptor, errorString)
        Me.SetWarning(propertyDescriptor, warningString)
    End Sub
    ''' <summary>
    ''' Performs the following data validation: Nullable, String and Email.
    ''' </summary>
    Protected Sub ValidateSingleEmailProperty(propertyDescriptor As BusinessEntityPropertyDescriptor, stringToValidate As String, Optional emailValidationRule As EmailValidationRuleEnum? = Nothing)
        ' A rule passed by the caller wins; otherwise the entity's GetEmailValidationRule applies.
        ' No separator is passed, so the value must be a single address.
        ValidateEmailProperty(propertyDescriptor, stringToValidate, Nothing, If(emailValidationRule, GetEmailValidationRule))
    End Sub
    ''' <summary>
    ''' Performs the following data validation: Nullable, String and Email.
    ''' </summary>
    Protected Sub ValidateMultipleEmailProperty(propertyDescriptor As BusinessEntityPropertyDescriptor, stringToValidate As String, Optional seperatorChar As Char = ";"c, Optional emailValidationRule As EmailValidationRuleEnum? = Nothing)
        ' The separator lets one property hold several addresses, semicolon-delimited by default.
        ValidateEmailProperty(propertyDescriptor, stringToValidate, seperatorChar, If(emailValidationRule, GetEmailValidationRule))
    End Sub
    ''' <summary>
    ''' Validates the string requirements of the BusinessEntityPropertyDescriptor as well as the e-mail address format.
    ''' </summary>
    Private Sub ValidateEmailProperty(propertyDescriptor As BusinessEntityPropertyDescriptor, stringToValidate As String, seperatorChar As Char?, emailValidationRule As EmailValidationRuleEnum)
        ' Runs the string checks first, which reset this descriptor's error and warning when the
        ' property is persisted.
        Me.ValidateStringProperty(propertyDescriptor, stringToValidate)
        ' The address check is skipped for properties that are not persisted, for
        ' IgnoreValidation, and for empty values, which the required check already covers.
        If Me.IsPropertyPersisted(propertyDescriptor) AndAlso emailValidationRule <> EmailValidationRuleEnum.IgnoreValidation AndAlso
                Not String.IsNullOrEmpty(stringToValidate) AndAlso Not stringToValidate.IsValidEmailAddress(seperatorChar) Then
            Dim errorString As String = propertyDescriptor.TooltipFriendlyName & " is not in a valid e-mail address. For example 'someone@example.com'"
            ' For multiple-address properties, the message adds an example joined with the actual
            ' separator character.
            If seperatorChar IsNot Nothing Then errorString &= " OR ('someone1@example.com" & seperatorChar & " someone2@example.com')"

            ' A format problem replaces any length error just stored for the same descriptor,
            ' because both go into the same slot.
            If emailValidationRule = EmailValidationRuleEnum.ValidateAsError Then
                Me.SetError(propertyDescriptor, errorString)
            Else
                Me.SetWarning(propertyDescriptor, errorString)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Validates against the BusinessEntityPropertyDescriptor information, i.e. Required and Minimum/Maximum value.
    ''' </summary>
    Protected Sub ValidateIntegerProperty(propertyDescriptor As BusinessEntityPropertyDescriptor, integerToValidate As Integer?)
        ' Same structure as the decimal validator, using MinInteger and MaxInteger as inclusive
        ' bounds.
        Dim errorString As String = Nothing
        Dim warningString As String = Nothing
        If Me.IsPropertyPersisted(propertyDescriptor) Then
            If Not integerToValidate.HasValue Then
                Me.ValidatePropertyValidationRequirement(propertyDescriptor, True, errorString, warningString)
            ElseIf integerToValidate < propertyDescriptor.MinInteger Or integerToValidate > propertyDescriptor.MaxInteger Then
                ' N0 shows the bounds with group separators and no decimals, for example "between
                ' 1 and 1,000".
                errorString = String.Format("{0} must be between {1:N0} and {2:N0}.", propertyDescriptor.TooltipFriendlyName, propertyDescriptor.MinInteger, propertyDescriptor.MaxInteger)
            End If
        End If

        Me.SetError(propertyDescriptor, errorString)
        Me.SetWarning(propertyDescriptor, warningString)
    End Sub
    ''' <summary>
    ''' Validates against the BusinessEntityPropertyDescriptor information, i.e. MinLength, MaxLength, Required.
    ''' </summary>
    Protected Sub ValidateStringProperty(propertyDescriptor As BusinessEntityPropertyDescriptor, stringToValidate As String)
        ' For a property that is not persisted, this method leaves any existing messages untouched
        ' instead of clearing them.
        If Me.IsPropertyPersisted(propertyDescriptor) Then
            Dim errorString As String = Nothing
            Dim warningString As String = Nothing
            ' Nothing and an empty string are treated alike and go to the requirement check rather
            ' than the length checks.
            If String.IsNullOrEmpty(stringToValidate) Then
                Me.ValidatePropertyValidationRequirement(propertyDescriptor, True, errorString, warningString)
            ElseIf stringToValidate.Length < propertyDescriptor.MinLength Then
                errorString = propertyDescriptor.TooltipFriendlyName & " must contain at least " & propertyDescriptor.MinLength.ToString & " characters."
            ElseIf stringToValidate.Length > propertyDescriptor.MaxLength Then
                errorString = propertyDescriptor.TooltipFriendlyName & " cannot exceed " & propertyDescriptor.MaxLength.ToString & " characters."
            End If

            Me.SetError(propertyDescriptor, errorString)
            Me.SetWarning(propertyDescriptor, warningString)
        End If
    End Sub
    ''' <summary>
    ''' Validates the input against the Required property of the BusinessEntityPropertyDescriptor. Ensure HasBeenSet.
    ''' </summary>
    Protected Sub ValidateNullableProperty(propertydescriptor As BusinessEntityPropertyDescriptor, isEquivalentToNull As Boolean)
        ' Lets callers decide what counts as empty, for example a zero key or an unset reference,
        ' and applies only the requirement rule to it.
        Dim errorString As String = Nothing
        Dim warningString As String = Nothing
        Me.ValidatePropertyValidationRequirement(propertydescriptor, isEquivalentToNull, errorString, warningString)

        Me.SetError(propertydescriptor, errorString)
        Me.SetWarning(propertydescriptor, warningString)
    End Sub
    ''' <summary>
    ''' Produces at most one message. Mandatory gives an error and Preferred gives a warning; any
    ''' other requirement, a non-empty value or a property that is not persisted leaves both ByRef
    ''' strings unchanged.
    ''' </summary>
    Private Sub ValidatePropertyValidationRequirement(propertyDescriptor As BusinessEntityPropertyDescriptor, isEquivalentToNull As Boolean, ByRef errorString As String, ByRef warningString As String)
        If isEquivalentToNull AndAlso Me.IsPropertyPersisted(propertyDescriptor) Then
            If propertyDescriptor.ValidationRequirement = ValidationRequirementEnum.Mandatory Then
                errorString = propertyDescriptor.TooltipFriendlyName & " cannot be empty."
            ElseIf propertyDescriptor.ValidationRequirement = ValidationRequirementEnum.Preferred Then
                warningString = propertyDescriptor.TooltipFriendlyName & " shouldn't be empty."
            End If
        End If
    End Sub
#End Region
#End Region
#Region "INotifyPropertyChanging"
    ''' <summary> Raised before a property is about to be changed. </summary>
    Public Event PropertyChanging(sender As Object, e As PropertyChangingEventArgs) Implements INotifyPropertyChanging.PropertyChanging
#Region "Persistence of Changed Properties"
    ''' <summary>
    ''' Used as a concurrent set of property names (the Byte value is ignored). It is Nothing until
    ''' the first recorded change, and a non-empty set is what makes PersistenceState report
    ''' Modified.
    ''' </summary>
    Private m_WhichPropertyChanged As ConcurrentDictionary(Of String, Byte)

    Private ReadOnly Property WhichPropertyChanged As ConcurrentDictionary(Of String, Byte)
        Get
            If m_WhichPropertyChanged Is Nothing Then
                ' CompareExchange installs the new dictionary only if the field is still Nothing,
                ' so racing callers all end up using the same instance.
                Threading.Interlocked.CompareExchange(m_WhichPropertyChanged, New ConcurrentDictionary(Of String, Byte)(StringComparer.Ordinal), Nothing)
            End If
            Return m_WhichPropertyChanged
        End Get
    End Property
    ''' <summary>
    ''' Returns a comma seperated string containing all the properties that have been modified, 
    ''' Returns Nothing if the class has any other status other than modified (i.e. Created / Unchanged). 
    ''' </summary>
    Public Function GetChangedProperties() As String
        ' Joins the recorded names with ", ". ConcurrentDictionary does not define the order of
        ' its keys, so the order may vary. A Created entity returns Nothing even when it has
        ' recorded changes.
        Return If(Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Modified,
                  String.Join(", ", WhichPropertyChanged.Keys),
                  Nothing)
    End Function
    ''' <summary>
    ''' Returns True if the BusinessEntity has Modified a specific Property (i.e. PersistenceState = modified)
    ''' </summary>
    ''' <param name="propertyDescriptor"></param>
    ''' <returns>True or False</returns>
    Public Function HasPropertyChanged(propertyDescriptor As BusinessEntityPropertyDescriptor) As Boolean
        ' True only for a Modified entity whose descriptor Name is recorded. A Created entity
        ' therefore returns False even after a change; SqlLoadBuilder relies on this to decide
        ' which properties a reload may overwrite.
        Return If(Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Modified And (Not String.IsNullOrEmpty(propertyDescriptor.Name)) AndAlso Me.WhichPropertyChanged.ContainsKey(propertyDescriptor.Name), True, False)
    End Function
    ''' <summary>
    ''' Returns True if the BusinessEntity has not been Modified from it's Default State. It has neither been persisted to a data source or has not Modified any Properties.
    ''' </summary>
    ''' <returns>True or False</returns>
    Public Function IsInDefaultState() As Boolean
        ' Unchanged always counts as default. Created counts only when no change has been
        ' recorded; Modified never does.
        Select Case Me.PersistenceState
            Case IPersistenceState.PersistenceStateEnum.Unchanged
                Return True
            Case IPersistenceState.PersistenceStateEnum.Created
                Return m_WhichPropertyChanged.IsNullOrEmpty
        End Select
        Return False
    End Function
#End Region
    ''' <summary> Shared Empty Property Changing Event Agrument </summary>
    Private Shared s_EmptyChangingEventArgs As PropertyChangingEventArgs
    ''' <summary>
    ''' Raises the changing event with an empty property name.
    ''' </summary>
    Protected Sub OnPropertyChanging()
        ' Builds one shared argument object with an empty property name on first use;
        ' CompareExchange keeps the first instance if threads race.
        If s_EmptyChangingEventArgs Is Nothing Then Threading.Interlocked.CompareExchange(s_EmptyChangingEventArgs, New PropertyChangingEventArgs(String.Empty), Nothing)

        RaiseEvent PropertyChanging(Me, s_EmptyChangingEventArgs)
    End Sub
#End Region
#Region "INotifyPropertyChanged"
    ''' <summary> Raised when a property on this object has been changed. </summary>
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Segregated to specific property IF that property is tagged as DatabaseType = not nothing
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(propertyDescriptor As BusinessEntityPropertyDescriptor, Optional behaviour As PropertyChangeBehaviourEnum = PropertyChangeBehaviourEnum.DefaultBehaviour)
        ' Records a change only for properties with a DatabaseType, and never while loading or
        ' reloading, so values written by SqlLoadBuilder do not make the entity Modified.
        If behaviour <> PropertyChangeBehaviourEnum.SuppressRememberDatabaseChange And Not Me.IsLoading And Not Me.IsReloading And propertyDescriptor.DatabaseType IsNot Nothing Then
            Me.WhichPropertyChanged.TryAdd(propertyDescriptor.Name, 0)
        End If
        ' PropertyChangedEvent is the event's hidden backing delegate; checking it skips the raise
        ' when nothing is subscribed.
        If behaviour <> PropertyChangeBehaviourEnum.SuppressRaiseEvent AndAlso PropertyChangedEvent IsNot Nothing Then
            RaiseEvent PropertyChanged(Me, propertyDescriptor.PropertyChangedEventArgs)
        End If
    End Sub
    ''' <summary>
    ''' Used to Alert the Database that the Entity Changed
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub OnEntityChanged()
        ' Raises PropertyChanged with a Nothing property name, which INotifyPropertyChanged
        ' listeners take to mean that every property may have changed.
        If PropertyChangedEvent IsNot Nothing Then RaiseEvent PropertyChanged(Me, GetEmptyPropertyChangedEventArgument())
    End Sub
    ''' <summary>
    ''' Because the propertyChanged event happens at the end of the Setting Property we need need to use a Static here instead of a Shared variable. 
    ''' </summary>
    Private Shared Function GetEmptyPropertyChangedEventArgument() As PropertyChangedEventArgs
        ' The static local persists across calls, but the WeakReference lets the argument object
        ' be collected when no listener holds it; the next call then makes a new one.
        Static w_EmptyChangedEventArgs As New WeakReference(Nothing)
        Dim s_EmptyChangedEventArgs As PropertyChangedEventArgs = DirectCast(w_EmptyChangedEventArgs.Target, PropertyChangedEventArgs)

        If s_EmptyChangedEventArgs Is Nothing Then
            s_EmptyChangedEventArgs = New PropertyChangedEventArgs(Nothing)
            w_EmptyChangedEventArgs.Target = s_EmptyChangedEventArgs
        End If
        Return s_EmptyChangedEventArgs
    End Function

    ''' <summary>
    ''' Plain values, not flags: a caller can suppress either the change record or the event, not
    ''' both in one call.
    ''' </summary>
    Protected Enum PropertyChangeBehaviourEnum
        DefaultBehaviour = 0
        SuppressRememberDatabaseChange = 1
        SuppressRaiseEvent = 2
    End Enum
#End Region
#Region "Persistence State and Loading and Saving implementation"
    ''' <summary>
    ''' Bit flags combined in m_InternalPersistenceState. For example, 3 means persisted and
    ''' currently loading, and 5 means persisted and currently saving.
    ''' </summary>
    Private Enum BusinessEntityPersistenceState As Integer
        IsPersisted = 1
        IsLoading = 2
        IsSaving = 4
        IsReloading = 8
    End Enum
    ''' <summary>
    ''' Starts at 0, so a new entity reports Created and none of the loading, reloading or saving
    ''' flags.
    ''' </summary>
    Private m_InternalPersistenceState As BusinessEntityPersistenceState

    ''' <summary>
    ''' Shared descriptors for the state properties, built once from the lambdas so that other code
    ''' can refer to them without reflection at each use.
    ''' </summary>
    Public Shared ReadOnly PersistenceStateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of BusinessEntityBase, IPersistenceState.PersistenceStateEnum)(Function(beb) beb.PersistenceState)
    Public Shared ReadOnly IsLoadingDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of BusinessEntityBase, Boolean)(Function(beb) beb.IsLoading)
    Public Shared ReadOnly IsSavingDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of BusinessEntityBase, Boolean)(Function(beb) beb.IsSaving)
    Public Shared ReadOnly IsReloadingDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of BusinessEntityBase, Boolean)(Function(beb) beb.IsReloading)

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property PersistenceState As IPersistenceState.PersistenceStateEnum Implements IPersistenceState.PersistenceState
        <DebuggerStepThrough()>
        Get
            ' Created while the IsPersisted bit is clear, even if changes were recorded. Once
            ' persisted, it is Modified when any change is recorded and Unchanged otherwise.
            If (m_InternalPersistenceState And BusinessEntityPersistenceState.IsPersisted) <> BusinessEntityPersistenceState.IsPersisted Then
                Return IPersistenceState.PersistenceStateEnum.Created
            ElseIf m_WhichPropertyChanged IsNot Nothing AndAlso m_WhichPropertyChanged.Any Then
                Return IPersistenceState.PersistenceStateEnum.Modified
            Else
                Return IPersistenceState.PersistenceStateEnum.Unchanged
            End If
        End Get
    End Property
    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property IsLoading As Boolean Implements IPersistenceState.IsLoading
        <DebuggerStepThrough()>
        Get
            ' Each flag property tests its single bit, so several flags can be True at once only
            ' if the Begin methods allowed it.
            Return (Me.m_InternalPersistenceState And BusinessEntityPersistenceState.IsLoading) = BusinessEntityPersistenceState.IsLoading
        End Get
    End Property
    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property IsSaving As Boolean Implements IPersistenceState.IsSaving
        <DebuggerStepThrough()>
        Get
            Return (Me.m_InternalPersistenceState And BusinessEntityPersistenceState.IsSaving) = BusinessEntityPersistenceState.IsSaving
        End Get
    End Property
    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property IsReloading As Boolean Implements IPersistenceState.IsReloading
        <DebuggerStepThrough()>
        Get
            Return (Me.m_InternalPersistenceState And BusinessEntityPersistenceState.IsReloading) = BusinessEntityPersistenceState.IsReloading
        End Get
    End Property
    ''' <summary>
    ''' Indicates if the object has been modified and will be marked for saving when the ISession saves.
    ''' </summary>
    ''' <remarks>
    ''' Override if additional clauses are required.
    ''' </remarks>
    Public Overridable ReadOnly Property ShouldSaveEntity As Boolean Implements IPersistenceState.ShouldSaveEntity
        <DebuggerStepThrough()>
        Get
            ' Created and Modified entities are saved; only Unchanged ones are skipped.
            Return Me.PersistenceState <> IPersistenceState.PersistenceStateEnum.Unchanged
        End Get
    End Property

    ''' <summary>
    ''' The public interface methods forward to overridable Internal methods, so derived entities
    ''' can extend the state transitions without reimplementing the interface.
    ''' </summary>
    Public Sub BeginLoadEntity() Implements IPersistenceState.BeginLoadEntity
        Me.BeginLoadEntityInternal()
    End Sub
    Public Sub BeginReloadEntity() Implements IPersistenceState.BeginReloadEntity
        Me.BeginReloadEntityInternal()
    End Sub
    Public Sub EndLoadEntity() Implements IPersistenceState.EndLoadEntity
        Me.EndLoadEntityInternal()
    End Sub
    ''' <summary>
    ''' Not part of IPersistenceState; it clears the loading and reloading flags without marking the
    ''' entity persisted.
    ''' </summary>
    Public Sub CancelLoadEntity()
        Me.CancelLoadEntityInternal()
    End Sub
    Public Sub BeginSaveEntity() Implements IPersistenceState.BeginSaveEntity
        Me.BeginSaveEntityInternal()
    End Sub
    Public Sub EndSaveEntity() Implements IPersistenceState.EndSaveEntity
        Me.EndSaveEntityInternal()
    End Sub
    Public Sub CancelSaveEntity() Implements IPersistenceState.CancelSaveEntity
        Me.CancelSaveEntityInternal()
    End Sub

    ''' <summary>
    ''' A first load is allowed only on an idle, Created entity; any other combination throws before
    ''' the loading bit is set.
    ''' </summary>
    Protected Overridable Sub BeginLoadEntityInternal()
        If Me.IsSaving Then Throw New InvalidOperationException("Cannot call BeginLoadEntity when IsSaving is True.")
        If Me.IsLoading Then Throw New InvalidOperationException("Cannot call BeginLoadEntity when IsLoading is True.")
        If Me.IsReloading Then Throw New InvalidOperationException("Cannot call BeginLoadEntity when IsReloading is True.")
        If Me.PersistenceState <> IPersistenceState.PersistenceStateEnum.Created Then Throw New InvalidOperationException("Cannot call BeginLoadEntity when PersistenceState is not Created.")

        Me.m_InternalPersistenceState = Me.m_InternalPersistenceState Or BusinessEntityPersistenceState.IsLoading
    End Sub
    ''' <summary>
    ''' A reload requires an idle entity that has already been persisted, which is the opposite of
    ''' BeginLoadEntity's state rule.
    ''' </summary>
    Protected Overridable Sub BeginReloadEntityInternal()
        If Me.IsSaving Then Throw New InvalidOperationException("Cannot call BeginReloadData when IsSaving is True.")
        If Me.IsLoading Then Throw New InvalidOperationException("Cannot call BeginReloadData when IsLoading is True.")
        If Me.IsReloading Then Throw New InvalidOperationException("Cannot call BeginReloadData when IsReloading is True.")
        If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then Throw New InvalidOperationException("Cannot call BeginReloadData when PersistenceState is Created.")

        Me.m_InternalPersistenceState = Me.m_InternalPersistenceState Or BusinessEntityPersistenceState.IsReloading
    End Sub
    ''' <summary>
    ''' A completed first load sets IsPersisted, so a loaded entity becomes Unchanged rather than
    ''' Created.
    ''' </summary>
    Protected Overridable Sub EndLoadEntityInternal()
        If (Me.m_InternalPersistenceState And BusinessEntityPersistenceState.IsLoading) = BusinessEntityPersistenceState.IsLoading Then
            Me.m_InternalPersistenceState = Me.m_InternalPersistenceState Or BusinessEntityPersistenceState.IsPersisted
        End If
        ' Discards changes recorded before the load began, because a Created entity could have had
        ' properties set before BeginLoadEntity.
        If Me.IsLoading Then Me.m_WhichPropertyChanged = Nothing
        ' Clears both flags, so one call ends either a load or a reload. After a reload the
        ' recorded changes survive, and the entity stays Modified.
        Me.m_InternalPersistenceState = Me.m_InternalPersistenceState And Not (BusinessEntityPersistenceState.IsLoading Or BusinessEntityPersistenceState.IsReloading)
    End Sub
    ''' <summary>
    ''' Because IsPersisted is left alone, a cancelled first load leaves the entity Created and a
    ''' cancelled reload leaves it in its previous state.
    ''' </summary>
    Protected Overridable Sub CancelLoadEntityInternal()
        Me.m_InternalPersistenceState = Me.m_InternalPersistenceState And Not BusinessEntityPersistenceState.IsLoading And Not BusinessEntityPersistenceState.IsReloading
    End Sub
    ''' <summary>
    ''' Saving is refused during a load or reload and cannot be nested; the persistence state itself
    ''' is not checked.
    ''' </summary>
    Protected Overridable Sub BeginSaveEntityInternal()
        If Me.IsSaving Then Throw New InvalidOperationException("Cannot call BeginSaveData when IsSaving is True.")
        If Me.IsLoading Then Throw New InvalidOperationException("Cannot call BeginSaveData when IsLoading is True.")
        If Me.IsReloading Then Throw New InvalidOperationException("Cannot call BeginSaveData when IsReloading is True.")

        Me.m_InternalPersistenceState = Me.m_InternalPersistenceState Or BusinessEntityPersistenceState.IsSaving
    End Sub
    ''' <summary>
    ''' Marks the entity persisted and clears its recorded changes, so a saved entity reports
    ''' Unchanged. The set instance is kept and only emptied.
    ''' </summary>
    Protected Overridable Sub EndSaveEntityInternal()
        Me.m_InternalPersistenceState = (Me.m_InternalPersistenceState Or BusinessEntityPersistenceState.IsPersisted) And Not BusinessEntityPersistenceState.IsSaving
        If Me.m_WhichPropertyChanged IsNot Nothing Then Me.WhichPropertyChanged.Clear()
    End Sub
    ''' <summary>
    ''' Recorded changes are kept, so the entity still reports Created or Modified and
    ''' ShouldSaveEntity stays True.
    ''' </summary>
    Protected Overridable Sub CancelSaveEntityInternal()
        Me.m_InternalPersistenceState = Me.m_InternalPersistenceState And Not BusinessEntityPersistenceState.IsSaving
    End Sub
#End Region
#Region "SynchronisedByGateway Property and its inner workings"
    ''' <summary>
    ''' The shared descriptor is also what the base IsPropertyUsedInClass compares against to
    ''' exclude this property.
    ''' </summary>
    Public Shared ReadOnly SynchronisedByGatewayDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of BusinessEntityBase, GatewayApplicationEnum)(Function(x) x.SynchronisedByGateway)
    Private m_SynchronisedByGateway As GatewayApplicationEnum
    ''' <summary>
    ''' SynchronisedByGateway can be used to indicate which Gateway Application is trying to alter the BusinessEntity.
    ''' </summary>
    ''' <remarks>
    ''' SynchronisedByGateway is used in Retriever Permissions to specify that while the user does not have the Permission to change a property,
    '''   if the property is being changed by a Gateway Application, allow the change.
    ''' SynchronisedByGateway is also used in Business Rules to specify if a specifc Gateway Application can alter the BusinessEntity.
    ''' </remarks>
    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property SynchronisedByGateway As GatewayApplicationEnum
        Set(value As GatewayApplicationEnum)
            ' Setting the current value again raises no events and records no change.
            If value <> m_SynchronisedByGateway Then
                Me.OnPropertyChanging()
                Me.m_SynchronisedByGateway = value
                Me.OnPropertyChanged(SynchronisedByGatewayDescriptor)
            End If
        End Set
        <DebuggerStepThrough()>
        Get
            Return Me.m_SynchronisedByGateway
        End Get
    End Property
#End Region
#Region "Loading Data Implementation"
    ''' <summary>
    ''' Entities that support table-based loading must override this; reading it on any other type
    ''' throws.
    ''' </summary>
    Protected Overridable ReadOnly Property DatabaseTableName As String
        Get
            Throw New NotSupportedException("DatabaseTableName is not supported in " & Me.GetType().Name)
        End Get
    End Property
    ''' <summary>
    ''' Shared access point that lets code holding only a base reference read the protected
    ''' overridable table name.
    ''' </summary>
    Protected Shared Function GetDatabaseTableName(entity As BusinessEntityBase) As String
        Return entity.DatabaseTableName
    End Function
    ''' <summary>
    ''' Reads the default CommandTimeout of a fresh SqlCommand (30 seconds by the library's default)
    ''' once and caches it in the static local.
    ''' </summary>
    Private Shared Function GetDatabaseDefaultQueryTimeout() As Integer
        Static s_queryTimeOut As Integer?
        If s_queryTimeOut Is Nothing Then
            Using timeoutCommand As New Data.SqlClient.SqlCommand
                s_queryTimeOut = timeoutCommand.CommandTimeout
            End Using
        End If
        Return s_queryTimeOut.Value
    End Function
    ''' <summary>
    ''' Overridable per entity type; the base returns the cached SqlCommand default.
    ''' </summary>
    Protected Overridable Function GetDatabaseQueryTimeout() As Integer
        Return GetDatabaseDefaultQueryTimeout()
    End Function
#Region "SqlLoadBuilder"
    ''' <summary>
    ''' Builds and runs a SELECT for one entity type. Each registered property contributes a column
    ''' and a setter, and the rows either create new entities or refresh the existing ones of
    ''' ReloadBaseCollection matched by key. Derived builders customise it through the overridable
    ''' SQL hooks and the load stubs.
    ''' </summary>
    Protected Class SqlLoadBuilder(Of TBusinessEntity As BusinessEntityBase)
        ''' <summary>
        ''' Pairs a database column, reached through a descriptor, with a typed setter, a value to
        ''' use for DBNull, a load option and the entity type the setter applies to.
        ''' </summary>
        Public Class SqlLoadBuilderProperty
            Private m_PropertyDescriptor As BusinessEntityPropertyDescriptor
            Public ReadOnly Property PropertyDescriptor As BusinessEntityPropertyDescriptor
                Get
                    Return m_PropertyDescriptor
                End Get
            End Property

            ''' <summary>
            ''' Setter wrapped to a common signature so that the builder can invoke properties of
            ''' different types and subclasses alike.
            ''' </summary>
            Private m_PropertySetAction As Action(Of TBusinessEntity, Object)
            Public ReadOnly Property SetAction As Action(Of TBusinessEntity, Object)
                Get
                    Return m_PropertySetAction
                End Get
            End Property

            Private m_ValueIfNull As Object
            Public ReadOnly Property ValueIfNull As Object
                Get
                    Return m_ValueIfNull
                End Get
            End Property

            Private m_LoadOptions As LoadOptionsEnum
            Public ReadOnly Property LoadOptions As LoadOptionsEnum
                Get
                    Return m_LoadOptions
                End Get
            End Property

            ''' <summary>
            ''' Runtime entity types equal to or derived from this type receive the value; other
            ''' entity types skip the property.
            ''' </summary>
            Private m_BusinessEntityType As Type
            Public ReadOnly Property BusinessEntityType As Type
                Get
                    Return m_BusinessEntityType
                End Get
            End Property

            ''' <summary>
            ''' Column position in the current result set; it is refreshed from the reader at the
            ''' start of every load.
            ''' </summary>
            Private m_Ordinal As Integer
            Public ReadOnly Property Ordinal As Integer
                Get
                    Return Me.m_Ordinal
                End Get
            End Property
            Public Sub SetOrdinal(ordinal As Integer)
                Me.m_Ordinal = ordinal
            End Sub

            ''' <summary>
            ''' When empty, the builder's SqlTableAlias is used in the SELECT list.
            ''' </summary>
            Public Property TableAlias As String

            ''' <summary>
            ''' Private so that instances come only from GetInstance, which fills every field.
            ''' </summary>
            Private Sub New()
            End Sub
            ''' <summary>
            ''' Compiles the expression into a setter and also inspects it to find the target
            ''' property's descriptor, so the caller does not have to name the descriptor.
            ''' </summary>
            Public Shared Function GetInstance(Of TEntity As TBusinessEntity, TPropertyType)(lambda As Expression(Of Action(Of TEntity, TPropertyType)), valueIfNull As TPropertyType, loadOptions As LoadOptionsEnum) As SqlLoadBuilderProperty
                Dim loadProperty As New SqlLoadBuilderProperty
                Dim propertySetter As Action(Of TEntity, TPropertyType) = lambda.Compile
                ' Casts the entity and the value back to their real types on every call; a value
                ' of the wrong type throws InvalidCastException here.
                loadProperty.m_PropertySetAction = Sub(tbe, x) propertySetter(DirectCast(tbe, TEntity), DirectCast(x, TPropertyType))
                loadProperty.m_ValueIfNull = valueIfNull
                loadProperty.m_PropertyDescriptor = GetPropertyDescriptorFromActionLambda(lambda)
                loadProperty.m_LoadOptions = loadOptions
                loadProperty.m_BusinessEntityType = GetType(TEntity)
                Return loadProperty
            End Function
            ''' <summary>
            ''' For setters given as plain delegates, which cannot be inspected, so the caller
            ''' supplies the descriptor.
            ''' </summary>
            Public Shared Function GetInstance(Of TEntity As TBusinessEntity, TActionProperty)(actionLambda As Action(Of TEntity, TActionProperty), propertyDescriptor As BusinessEntityPropertyDescriptor, valueIfNull As TActionProperty, loadOptions As LoadOptionsEnum) As SqlLoadBuilderProperty
                Dim loadProperty As New SqlLoadBuilderProperty
                loadProperty.m_PropertySetAction = Sub(tbe, x) actionLambda(DirectCast(tbe, TEntity), DirectCast(x, TActionProperty))
                loadProperty.m_PropertyDescriptor = propertyDescriptor
                loadProperty.m_BusinessEntityType = GetType(TEntity)
                loadProperty.m_ValueIfNull = valueIfNull
                loadProperty.m_LoadOptions = loadOptions
                Return loadProperty
            End Function

            ''' <summary>
            ''' Derives the descriptor from the lambda's body, looking the property up on the type
            ''' of the lambda's first parameter.
            ''' </summary>
            Private Shared Function GetPropertyDescriptorFromActionLambda(Of TPropertyType, TEntity As TBusinessEntity)(lambda As Expression(Of Action(Of TEntity, TPropertyType))) As BusinessEntityPropertyDescriptor
                Dim actionLambda As LambdaExpression = lambda
                Dim propertyInfo As PropertyInfo = Nothing

                Dim businessEntityType As Type = lambda.Parameters.First.Type
                ' When the body invokes another lambda, that inner lambda is unwrapped and
                ' inspected instead.
                If TypeOf lambda.Body Is InvocationExpression Then actionLambda = DirectCast(DirectCast(lambda.Body, InvocationExpression).Expression, LambdaExpression)
                Dim methodCall As MethodCallExpression = DirectCast(actionLambda.Body, MethodCallExpression)
                ' For a call on a dictionary, the property is named by the member accessed in the
                ' call's last argument.
                If methodCall.Object.Type.GetInterface(GetType(IDictionary).FullName) IsNot Nothing Then
                    Dim valueMemberExpression As MemberExpression = DirectCast(methodCall.Arguments.Last, MemberExpression)
                    propertyInfo = businessEntityType.GetProperty(valueMemberExpression.Member.Name)
                Else
                    ' Otherwise the call is a property setter: for example, set_Name gives the
                    ' property Name.
                    propertyInfo = businessEntityType.GetProperty(methodCall.Method.Name.Replace("set_", String.Empty))
                End If

                Return BusinessEntityPropertyDescriptor.GetPropertyDescriptorFromTypeAndPropertyName(businessEntityType, propertyInfo.Name)
            End Function
        End Class
        ''' <summary>
        ''' LoadOnce is used within the DataProvider to load the GEM and Data Warehouse Properties and all ListGroups.
        ''' Reload is used to reload all Properties if their Persistence state is Unchanged.
        ''' </summary>
        ''' <remarks></remarks>
        Public Enum LoadOptionsEnum
            ''' <summary>
            ''' LoadOnce properties are written only when an entity is first loaded and are skipped
            ''' on reload; Reload properties are also refreshed on reload, unless the entity has
            ''' changed them locally.
            ''' </summary>
            LoadOnce
            Reload
        End Enum

        ''' <summary>
        ''' Registration order is the order of the SELECT columns.
        ''' </summary>
        Private ReadOnly m_Properties As New List(Of SqlLoadBuilderProperty)
        ''' <summary>
        ''' Extra columns selected without a setter, so that overrides of GetNewBusinessEntity and
        ''' the stubs can read them from the record.
        ''' </summary>
        Private ReadOnly m_AdditionalDatabaseColumns As New List(Of String)

#Region "Properties"
#Region "SqlConnection"
        ''' <summary>
        ''' This property is not used on Business Entity as the SqlConnection Must be passed into the Load Method.
        ''' If a BusinessEntity Collection of TBusinessEntity inherits for this Object, SqlConnection must be provided. 
        ''' For other Business Entities this property does not need to be defined.
        ''' </summary>
        Protected Overridable ReadOnly Property SqlConnection As SqlClient.SqlConnection
            Get
                ' The parameterless Load and ParallelLoad overloads call Open on this value, so
                ' builders used that way must override it to return a connection.
                Return Nothing
            End Get
        End Property
#End Region
#Region "sqlTable"
        Private _SqlTable As String
        Public Property SqlTable() As String
            Get
                Return Me._SqlTable
            End Get
            Set(ByVal value As String)
                Me._SqlTable = value
            End Set
        End Property
#End Region
#Region "sqlTableAlias"
        ''' <summary>
        ''' Default alias used in the FROM clause and for every column whose property has no
        ''' TableAlias of its own.
        ''' </summary>
        Private _SqlTableAlias As String = "t"
        Public Property SqlTableAlias() As String
            Get
                Return Me._SqlTableAlias
            End Get
            Set(ByVal value As String)
                Me._SqlTableAlias = value
            End Set
        End Property
#End Region
#Region "BusinessEntityConstructorFunction"
        ''' <summary>
        ''' Called by the default GetNewBusinessEntity for every row that needs a new entity.
        ''' </summary>
        Private _BusinessEntityConstructorFunction As Func(Of TBusinessEntity)
        Public Property BusinessEntityConstructorFunction As Func(Of TBusinessEntity)
            Get
                Return Me._BusinessEntityConstructorFunction
            End Get
            Set(value As Func(Of TBusinessEntity))
                Me._BusinessEntityConstructorFunction = value
            End Set
        End Property
#End Region
#Region "LoadedItems"
        ''' <summary>
        ''' Nothing until a load has run; after a load it holds the new and refreshed entities, in
        ''' the order the query produced them.
        ''' </summary>
        Private m_LoadedItems As List(Of TBusinessEntity)

        Public ReadOnly Property LoadedItems As List(Of TBusinessEntity)
            Get
                Return Me.m_LoadedItems
            End Get
        End Property
#End Region
#Region "ReloadBaseCollection"
        ''' <summary>
        ''' Setting this switches the builder into reload mode: matching rows refresh existing
        ''' members, new rows are added, and members absent from the result are removed.
        ''' </summary>
        Private m_ReloadBaseCollection As IList(Of TBusinessEntity)
        Public Property ReloadBaseCollection As IList(Of TBusinessEntity)
            Get
                Return Me.m_ReloadBaseCollection
            End Get
            Set(value As IList(Of TBusinessEntity))
                Me.m_ReloadBaseCollection = value
            End Set
        End Property
#End Region
#Region "DeletedObjectsCollection"
        ''' <summary>
        ''' When it is left Nothing and the reload collection is a BusinessEntityCollection, the
        ''' load takes that collection's DeletedObjects.
        ''' </summary>
        Private m_DeletedObjectsCollection As IList(Of TBusinessEntity)
        Public Property DeletedObjectsCollection As IList(Of TBusinessEntity)
            Get
                Return Me.m_DeletedObjectsCollection
            End Get
            Set(ByVal value As IList(Of TBusinessEntity))
                Me.m_DeletedObjectsCollection = value
            End Set
        End Property
#End Region
#Region "ReloadLookupDictionary"
        ''' <summary>
        ''' Maps key values to existing entities; when it is Nothing during a reload, it is built
        ''' from ReloadBaseCollection with the key function.
        ''' </summary>
        Private m_ReloadLookupDictionary As IDictionary
        Public Property ReloadLookupDictionary As IDictionary
            Get
                Return Me.m_ReloadLookupDictionary
            End Get
            Set(ByVal value As IDictionary)
                Me.m_ReloadLookupDictionary = value
            End Set
        End Property
#End Region
        ''' <summary>
        ''' Key extractor and key column descriptor set together by
        ''' SetReloadLookupDictionaryKeyFunction; the ordinal is resolved from the reader at each
        ''' load.
        ''' </summary>
        Private m_ReloadLookupDictionaryKeyFunction As Func(Of TBusinessEntity, Object)
        Private m_ReloadLookupDictionaryKeyPropertyDescriptor As BusinessEntityPropertyDescriptor
        Private m_ReloadLookupDictionaryKeyOrdinal As Integer
#Region "EndLoadData"
        ''' <summary>
        ''' When False, loaded entities stay in the loading or reloading state, and the caller must
        ''' call EndLoadEntity on each before other state changes are accepted.
        ''' </summary>
        Private _EndLoadData As Boolean = True
        Public Property EndLoadData() As Boolean
            Get
                Return Me._EndLoadData
            End Get
            Set(ByVal value As Boolean)
                Me._EndLoadData = value
            End Set
        End Property
#End Region
#Region "LoggingIndentation"
        ''' <summary>
        ''' Sets how many indentation units prefix the load summary text.
        ''' </summary>
        Private _LoggingIndentation As Integer
        Friend Property LoggingIndentation As Integer
            Get
                Return Me._LoggingIndentation
            End Get
            Set(ByVal value As Integer)
                Me._LoggingIndentation = value
            End Set
        End Property
#End Region
#Region "WhereBuilder"
        Private m_WhereBuilder As SqlWhereBuilder
        Public Property WhereBuilder() As SqlWhereBuilder
            Get
                ' Created on first read, so callers can add conditions without setting it;
                ' IsWhereBuilderEmpty reads the field directly and so never creates it.
                If Me.m_WhereBuilder Is Nothing Then Me.m_WhereBuilder = New SqlWhereBuilder
                Return Me.m_WhereBuilder
            End Get
            Set(ByVal value As SqlWhereBuilder)
                Me.m_WhereBuilder = value
            End Set
        End Property
#End Region
#End Region
#Region "Public Methods"
        ''' <summary>
        ''' Must be called before any reload: the key function builds the lookup dictionary and
        ''' matches deleted objects, and the descriptor locates the key column in each row.
        ''' </summary>
        Public Sub SetReloadLookupDictionaryKeyFunction(idFunction As Expression(Of Func(Of TBusinessEntity, Object)), idBEPD As BusinessEntityPropertyDescriptor)
            Me.m_ReloadLookupDictionaryKeyFunction = idFunction.Compile
            Me.m_ReloadLookupDictionaryKeyPropertyDescriptor = idBEPD
        End Sub
#Region "AddProperty Method"
        ''' <summary>
        ''' Shortest form: Nothing, the type's default, stands in for DBNull, and the property is
        ''' refreshed on reload.
        ''' </summary>
        Public Function AddProperty(Of TPropertyType, TEntity As TBusinessEntity)(lambda As Expression(Of Action(Of TEntity, TPropertyType))) As SqlLoadBuilderProperty
            Return AddProperty(Of TPropertyType, TEntity)(lambda, Nothing, LoadOptionsEnum.Reload)
        End Function
        Public Function AddProperty(Of TPropertyType, TEntity As TBusinessEntity)(lambda As Expression(Of Action(Of TEntity, TPropertyType)), valueIfNull As TPropertyType) As SqlLoadBuilderProperty
            ' Returns the registered property so that callers can set its TableAlias.
            Dim loadProperty As SqlLoadBuilderProperty = SqlLoadBuilderProperty.GetInstance(lambda, valueIfNull, LoadOptionsEnum.Reload)
            Me.m_Properties.Add(loadProperty)
            Return loadProperty
        End Function
        Public Function AddProperty(Of TPropertyType, TEntity As TBusinessEntity)(lambda As Expression(Of Action(Of TEntity, TPropertyType)), loadOptions As LoadOptionsEnum) As SqlLoadBuilderProperty
            Dim loadProperty As SqlLoadBuilderProperty = SqlLoadBuilderProperty.GetInstance(lambda, Nothing, loadOptions)
            Me.m_Properties.Add(loadProperty)
            Return loadProperty
        End Function
        Public Function AddProperty(Of TPropertyType, TEntity As TBusinessEntity)(lambda As Expression(Of Action(Of TEntity, TPropertyType)), valueIfNull As TPropertyType, loadOptions As LoadOptionsEnum) As SqlLoadBuilderProperty
            Dim loadProperty As SqlLoadBuilderProperty = SqlLoadBuilderProperty.GetInstance(lambda, valueIfNull, loadOptions)
            Me.m_Properties.Add(loadProperty)
            Return loadProperty
        End Function
#End Region
#Region "AddMethod Method"
        ''' <summary>
        ''' Defaults to Nothing for DBNull values and to reloading on every load.
        ''' </summary>
        Public Function AddMethod(Of TEntity As TBusinessEntity, TActionProperty)(actionLambda As Action(Of TEntity, TActionProperty), propertyDescriptor As BusinessEntityPropertyDescriptor) As SqlLoadBuilderProperty
            Return AddMethod(Of TEntity, TActionProperty)(actionLambda, propertyDescriptor, Nothing, LoadOptionsEnum.Reload)
        End Function
        Public Function AddMethod(Of TEntity As TBusinessEntity, TActionProperty)(actionLambda As Action(Of TEntity, TActionProperty), propertyDescriptor As BusinessEntityPropertyDescriptor, valueIfNull As TActionProperty, loadOptions As LoadOptionsEnum) As SqlLoadBuilderProperty
            Dim loadProperty As SqlLoadBuilderProperty = SqlLoadBuilderProperty.GetInstance(actionLambda, propertyDescriptor, valueIfNull, loadOptions)
            Me.m_Properties.Add(loadProperty)
            Return loadProperty
        End Function
#End Region
#End Region
#Region "SqlLoadBuilder AddDatabaseColumn"
        ''' <summary>
        ''' Column text is prefixed with the alias but not bracketed, so it may contain whatever the
        ''' caller passes.
        ''' </summary>
        Protected Friend Sub AddDatabaseColumn(columnName As String)
            Me.m_AdditionalDatabaseColumns.Add(columnName)
        End Sub
#End Region
#Region "SqlLoadBuilder GetCommandTextSql"
        ''' <summary>
        ''' Override points for the command: text from the filter hook comes before the SELECT, join
        ''' text follows the FROM line, and the additional hook runs last.
        ''' </summary>
        Protected Overridable Sub InsertFilterTableSqlQuery(ByVal commandTextBuilder As StringBuilder)
        End Sub
        Protected Overridable Function GetSqlFromComponentCommandText() As String
            Return String.Empty
        End Function
        Protected Overridable Sub InsertAdditionalSqlQuery(ByVal commandTextBuilder As StringBuilder)
        End Sub
        Protected Overridable Function GetCommand() As SqlClient.SqlCommand
            Return New SqlClient.SqlCommand
        End Function
        ''' <summary>
        ''' Assembles the filter hook output, the SELECT list, FROM with alias, optional join text,
        ''' the WHERE clause and the additional hook, in that order.
        ''' </summary>
        Friend Function GetCommandText() As String
            Dim commandTextBuilder As New StringBuilder(256)
            Me.InsertFilterTableSqlQuery(commandTextBuilder)

            commandTextBuilder.AppendLine()
            commandTextBuilder.Append("SELECT ")
            ' For example, properties on columns Name and Code with the default alias give "SELECT
            ' t.[Name], t.[Code]". Distinct drops a column that two properties share.
            commandTextBuilder.AppendLine(Me.m_Properties.Select(Function(p) (If(String.IsNullOrEmpty(p.TableAlias), SqlTableAlias, p.TableAlias) & ".[" & p.PropertyDescriptor.DatabaseColumnName & "]")).
                                                                 Union(Me.m_AdditionalDatabaseColumns.Select(Function(c) SqlTableAlias & "." & c)).Distinct.ToCommaSeperatedString(Function(s) s))

            ' The table name is inserted as given, followed by the alias.
            commandTextBuilder.Append("FROM ").Append(Me.SqlTable).Append(" ").AppendLine(SqlTableAlias)

            Dim joinSql As String = GetSqlFromComponentCommandText()
            If Not String.IsNullOrEmpty(joinSql) Then commandTextBuilder.AppendLine(joinSql)

            ' Need a Where Builder
            If Not Me.IsWhereBuilderEmpty Then commandTextBuilder.AppendLine(Me.m_WhereBuilder.Parse)

            Me.InsertAdditionalSqlQuery(commandTextBuilder)

            Return commandTextBuilder.ToString
        End Function
        Private Function IsWhereBuilderEmpty() As Boolean
            Return Me.m_WhereBuilder Is Nothing OrElse m_WhereBuilder.IsEmpty
        End Function
#End Region
#Region "SqlLoadBuilder Load"
        Public Function Load() As IList(Of TBusinessEntity)
            Return LoadInternal(Me.SqlTable, False, Nothing, Nothing)
        End Function
        Public Function Load(tableName As String) As IList(Of TBusinessEntity)
            Return LoadInternal(tableName, False, Nothing, Nothing)
        End Function
        Public Function Load(databaseConnection As SqlClient.SqlConnection, Optional databaseTransaction As SqlClient.SqlTransaction = Nothing) As IList(Of TBusinessEntity)
            Return LoadInternal(Me.SqlTable, False, databaseConnection, databaseTransaction)
        End Function
        Public Function Load(tableName As String, databaseConnection As SqlClient.SqlConnection, Optional databaseTransaction As SqlClient.SqlTransaction = Nothing) As IList(Of TBusinessEntity)
            Return LoadInternal(tableName, False, databaseConnection, databaseTransaction)
        End Function

        Public Function ParallelLoad() As IList(Of TBusinessEntity)
            Return LoadInternal(Me.SqlTable, True, Nothing, Nothing)
        End Function
        Public Function ParallelLoad(tableName As String) As IList(Of TBusinessEntity)
            Return LoadInternal(tableName, True, Nothing, Nothing)
        End Function
        Public Function ParallelLoad(databaseConnection As SqlClient.SqlConnection, Optional databaseTransaction As SqlClient.SqlTransaction = Nothing) As IList(Of TBusinessEntity)
            Return LoadInternal(Me.SqlTable, True, databaseConnection, databaseTransaction)
        End Function
        Public Function ParallelLoad(tableName As String, databaseConnection As SqlClient.SqlConnection, Optional databaseTransaction As SqlClient.SqlTransaction = Nothing) As IList(Of TBusinessEntity)
            Return LoadInternal(tableName, True, databaseConnection, databaseTransaction)
        End Function

        Private Function LoadInternal(tableName As String, loadInParallel As Boolean, Optional databaseConnection As SqlClient.SqlConnection = Nothing, Optional databaseTransaction As SqlClient.SqlTransaction = Nothing) As IList(Of TBusinessEntity)
            ' A filtered reload would treat every member outside the filter as missing and remove
            ' it from the collection, so reload mode requires an unfiltered query.
            If Me.ReloadBaseCollection IsNot Nothing And Not Me.IsWhereBuilderEmpty Then Throw New Exception("Cannot reload a filtered list.")
            ' The table passed in replaces SqlTable, so later calls without a table name reuse it.
            Me.SqlTable = tableName
            ' When no connection is supplied, the builder opens its own and disposes it in
            ' Finally; a supplied connection is neither opened nor closed here.
            Dim connectionWasNothing As Boolean = databaseConnection Is Nothing
            If connectionWasNothing Then
                databaseConnection = Me.SqlConnection
                databaseConnection.Open()
            End If
            Try
                Me.InitialiseLoadBuilder()
                ' InitialiseLoadBuilder runs before the command text is built, so it can still
                ' register properties and columns.
                Me.BeforeLoadFromDatabaseStub(databaseConnection)

                Using loadCommand As SqlClient.SqlCommand = Me.GetCommand
                    loadCommand.Connection = databaseConnection
                    loadCommand.CommandText = Me.GetCommandText
                    loadCommand.Transaction = databaseTransaction

                    ' Parameters are attached only when a WHERE clause was emitted, matching the
                    ' placeholders that Parse wrote.
                    If Not Me.IsWhereBuilderEmpty Then loadCommand.Parameters.AddRange(Me.WhereBuilder.GetWhereParameters().ToArray)

                    Using sqlReader As SqlClient.SqlDataReader = loadCommand.ExecuteReader
                        ' Both paths fill LoadedItems; the parallel one does not preserve row
                        ' order.
                        If loadInParallel Then
                            ParallelLoad(sqlReader)
                        Else
                            Me.Load(sqlReader)
                        End If
                    End Using
                End Using

            Finally
                If connectionWasNothing Then
                    databaseConnection.Dispose()
                    databaseConnection = Nothing
                End If
            End Try
            ' Runs after the Finally block, so when the builder opened its own connection the stub
            ' receives Nothing.
            Me.AfterLoadFromDatabaseStub(databaseConnection)
            Return Me.LoadedItems
        End Function
#End Region
#Region "SqlLoadBuilder Load Method"
        ''' <summary>
        ''' Reads the rows into entities, merges them into ReloadBaseCollection in reload mode, then
        ''' ends their load state. The stubs run in a fixed order around these steps.
        ''' </summary>
        Friend Function Load(ByVal sqlReader As SqlClient.SqlDataReader) As IList(Of TBusinessEntity)
            Dim loadingWatch As Stopwatch = Stopwatch.StartNew
            Me.BeforeReadingSqlDataReaderStub(sqlReader)
            If Me.ReloadBaseCollection IsNot Nothing Then
                If Me.m_ReloadLookupDictionaryKeyPropertyDescriptor IsNot Nothing Then
                    ' Resolves the key column once, so that each row's key can be read by
                    ' position.
                    Me.m_ReloadLookupDictionaryKeyOrdinal = sqlReader.GetOrdinal(Me.m_ReloadLookupDictionaryKeyPropertyDescriptor)
                End If
                If Me.ReloadLookupDictionary Is Nothing Then
                    ' Needs the key function from SetReloadLookupDictionaryKeyFunction.
                    ' ToDictionary throws when two collection members share a key.
                    Me.ReloadLookupDictionary = Me.ReloadBaseCollection.ToDictionary(Function(t) Me.m_ReloadLookupDictionaryKeyFunction.Invoke(t), Function(t) t)
                End If
                If Me.DeletedObjectsCollection Is Nothing And TypeOf Me.ReloadBaseCollection Is BusinessEntityCollection(Of TBusinessEntity) Then Me.DeletedObjectsCollection = DirectCast(Me.ReloadBaseCollection, BusinessEntityCollection(Of TBusinessEntity)).DeletedObjects
            End If

            ' Resolves every column position before reading; a registered column missing from the
            ' result makes GetOrdinal throw.
            For Each _Property As SqlLoadBuilderProperty In Me.m_Properties
                _Property.SetOrdinal(sqlReader.GetOrdinal(_Property.PropertyDescriptor.DatabaseColumnName))
            Next

            Me.BeforeBusinessEntityLoadStub()
            ' A row whose entity comes back as Nothing, because its key belongs to a deleted
            ' object, is dropped before loading.
            Me.m_LoadedItems = (From [record] In sqlReader.Cast(Of IDataRecord)() Select kvp = New KeyValuePair(Of IDataRecord, TBusinessEntity)([record], Me.GetNewBusinessEntityInternal(record)) Where kvp.Value IsNot Nothing Select LoadBusinessEntity(kvp.Value, kvp.Key)).ToList

            Me.AfterBusinessEntityLoadStub()
            Me.AfterReadingSqlDataReaderStub(sqlReader)

            If Me.ReloadBaseCollection IsNot Nothing Then
                ' Entities still in IsLoading were created for this load rather than found in the
                ' collection, so they are new rows to append.
                For Each businessEntity As TBusinessEntity In Me.LoadedItems.Where(Function(b) b.IsLoading)
                    Me.ReloadBaseCollection.Add(businessEntity)
                Next
                ' Members neither loaded nor reloaded in this pass were not returned by the query
                ' and are removed; unsaved Created members are kept. ToList takes a snapshot
                ' because the loop removes from the same collection.
                For Each businessEntityFromDatabase As TBusinessEntity In (From b In Me.ReloadBaseCollection Where Not (b.IsLoading Or b.IsReloading Or b.PersistenceState = IPersistenceState.PersistenceStateEnum.Created)).ToList
                    Me.ReloadBaseCollection.Remove(businessEntityFromDatabase)
                    Me.DeletedObjectsCollection.Remove(businessEntityFromDatabase)
                Next
            End If
            ' Must follow the merge above, because EndLoadEntity clears the IsLoading and
            ' IsReloading flags that the merge uses to tell new, refreshed and stale entities
            ' apart.
            If EndLoadData Then Me.LoadedItems.ForEach(Sub(businessEntity As TBusinessEntity)
                                                           Me.BeforeEndLoadDataStub(businessEntity)
                                                           businessEntity.EndLoadEntity()
                                                           Me.AfterEndLoadDataStub(businessEntity)
                                                       End Sub)

            loadingWatch.Stop()
            Dim reloadMessage As New StringBuilder
            reloadMessage.Append(StringExtensions.Repeat(VERBOSE_PROBLEM_INDENTATION, Me.LoggingIndentation))
            reloadMessage.Append("Loaded ").Append(Me.LoadedItems.Count.ToString).Append(" ").Append(GetType(TBusinessEntity).Name)
            reloadMessage.Append(" objects in ").Append(loadingWatch.ElapsedMilliseconds.ToString).Append("ms.")

            Return Me.LoadedItems
        End Function

        ''' <summary>
        ''' Same steps as Load, but entity loading and EndLoadEntity run on worker threads.
        ''' Overrides of the per-item and end-load stubs must therefore tolerate concurrent calls.
        ''' </summary>
        Friend Function ParallelLoad(ByVal sqlReader As SqlClient.SqlDataReader) As IList(Of TBusinessEntity)
            Dim loadingWatch As Stopwatch = Stopwatch.StartNew
            Me.BeforeReadingSqlDataReaderStub(sqlReader)
            If Me.ReloadBaseCollection IsNot Nothing Then
                If Me.m_ReloadLookupDictionaryKeyPropertyDescriptor IsNot Nothing Then
                    Me.m_ReloadLookupDictionaryKeyOrdinal = sqlReader.GetOrdinal(Me.m_ReloadLookupDictionaryKeyPropertyDescriptor)
                End If
                If Me.ReloadLookupDictionary Is Nothing Then
                    Me.ReloadLookupDictionary = Me.ReloadBaseCollection.ToDictionary(Function(t) Me.m_ReloadLookupDictionaryKeyFunction.Invoke(t), Function(t) t)
                End If
                If Me.DeletedObjectsCollection Is Nothing And TypeOf Me.ReloadBaseCollection Is BusinessEntityCollection(Of TBusinessEntity) Then Me.DeletedObjectsCollection = DirectCast(Me.ReloadBaseCollection, BusinessEntityCollection(Of TBusinessEntity)).DeletedObjects
            End If

            For Each _Property As SqlLoadBuilderProperty In Me.m_Properties
                _Property.SetOrdinal(sqlReader.GetOrdinal(_Property.PropertyDescriptor.DatabaseColumnName))
            Next

            Me.BeforeBusinessEntityLoadStub()
            ' The reader is enumerated and entities are created or looked up sequentially; only
            ' the Where and the LoadBusinessEntity step run in parallel, and without ordering.
            Me.m_LoadedItems = (From [record] In sqlReader.AsParallel.Cast(Of IDataRecord)().AsEnumerable Select New KeyValuePair(Of IDataRecord, TBusinessEntity)([record], Me.GetNewBusinessEntityInternal([record]))).AsParallel.Where(Function(kvp) kvp.Value IsNot Nothing).Select(Function(kvp) LoadBusinessEntity(kvp.Value, kvp.Key)).ToList

            Me.AfterBusinessEntityLoadStub()
            Me.AfterReadingSqlDataReaderStub(sqlReader)

            If Me.ReloadBaseCollection IsNot Nothing Then
                ' The loop body runs on one thread, so Add calls on the collection are not
                ' concurrent.
                For Each businessEntity As TBusinessEntity In Me.LoadedItems.AsParallel().Where(Function(b) b.IsLoading)
                    Me.ReloadBaseCollection.Add(businessEntity)
                Next
                For Each businessEntityFromDatabase As TBusinessEntity In (From b In Me.ReloadBaseCollection.AsParallel() Where Not (b.IsLoading Or b.IsReloading Or b.PersistenceState = IPersistenceState.PersistenceStateEnum.Created)).ToList
                    Me.ReloadBaseCollection.Remove(businessEntityFromDatabase)
                    Me.DeletedObjectsCollection.Remove(businessEntityFromDatabase)
                Next
            End If
            ' Parallel.ForEach returns only after every entity has finished EndLoadEntity and its
            ' stubs.
            If Me.EndLoadData Then Threading.Tasks.Parallel.ForEach(Me.LoadedItems, Sub(businessEntity As TBusinessEntity)
                                                                                        Me.BeforeEndLoadDataStub(businessEntity)
                                                                                        businessEntity.EndLoadEntity()
                                                                                        Me.AfterEndLoadDataStub(businessEntity)
                                                                                    End Sub)

            loadingWatch.Stop()
            Dim reloadMessage As New StringBuilder
            reloadMessage.Append(StringExtensions.Repeat(VERBOSE_PROBLEM_INDENTATION, Me.LoggingIndentation))
            reloadMessage.Append("Loaded ").Append(Me.LoadedItems.Count.ToString).Append(" ").Append(GetType(TBusinessEntity).Name)
            reloadMessage.Append(" objects in ").Append(loadingWatch.ElapsedMilliseconds.ToString).Append("ms.")

            Return Me.LoadedItems
        End Function
#End Region
#Region "SqlLoadBuilder Load Methods to populate LoadedItems"
        ''' <summary>
        ''' The default ignores the record; overrides can use it, for example to pick a subclass
        ''' from an extra column.
        ''' </summary>
        Protected Overridable Function GetNewBusinessEntity(loadedData As System.Data.IDataRecord) As TBusinessEntity
            Return Me.BusinessEntityConstructorFunction.Invoke
        End Function
        ''' <summary>
        ''' Returns the existing entity for a known key, a new one for an unknown key, or Nothing
        ''' when the key matches a locally deleted object, so that a deletion is not undone by the
        ''' load.
        ''' </summary>
        Private Function GetNewBusinessEntityInternal(ByVal [record] As IDataRecord) As TBusinessEntity
            Dim businessEntity As TBusinessEntity = Nothing
            Dim dictionaryKey As Object = Nothing
            ' The key is read whenever a lookup dictionary exists, even an empty one; otherwise
            ' dictionaryKey stays Nothing.
            If Me.ReloadLookupDictionary IsNot Nothing Then
                dictionaryKey = [record].GetValue(Me.m_ReloadLookupDictionaryKeyOrdinal)
                If Me.ReloadLookupDictionary.Contains(dictionaryKey) Then businessEntity = DirectCast(ReloadLookupDictionary(dictionaryKey), TBusinessEntity)
            End If

            ' Without a lookup dictionary, dictionaryKey stays Nothing, so a deleted object
            ' matches only if its key function also returns a value equal to Nothing.
            If businessEntity Is Nothing AndAlso (Me.DeletedObjectsCollection Is Nothing OrElse Not Me.DeletedObjectsCollection.Any(Function(e) Me.m_ReloadLookupDictionaryKeyFunction.Invoke(e).Equals(dictionaryKey))) Then
                businessEntity = Me.GetNewBusinessEntity([record])
            End If

            Return businessEntity
        End Function

        ''' <summary>
        ''' A Created entity receives a full load of every applicable property. A persisted one is
        ''' reloaded, and only Reload-option properties it has not changed locally are overwritten.
        ''' </summary>
        Private Function LoadBusinessEntity(businessEntity As TBusinessEntity, dataRecord As IDataRecord) As TBusinessEntity
            Dim businessEntityType As Type = businessEntity.GetType
            If businessEntity.PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
                businessEntity.BeginLoadEntity()
            Else
                businessEntity.BeginReloadEntity()
            End If
            Me.BeforeItemLoadedStub(businessEntity, dataRecord)
            If businessEntity.IsLoading Then
                ' Filters by runtime type, so one builder can load a mix of subclasses and each
                ' entity receives only the setters declared for its type or its base types.
                For Each _Property As SqlLoadBuilderProperty In From p In Me.m_Properties Where (businessEntityType Is p.BusinessEntityType Or businessEntityType.IsSubclassOf(p.BusinessEntityType))
                    Me.LoadProperty(businessEntity, _Property, dataRecord)
                Next
            Else
                For Each _Property As SqlLoadBuilderProperty In From p In Me.m_Properties Where (businessEntityType Is p.BusinessEntityType Or businessEntityType.IsSubclassOf(p.BusinessEntityType)) And p.LoadOptions = LoadOptionsEnum.Reload
                    ' Skips properties the entity has changed locally, so a reload does not
                    ' overwrite unsaved edits.
                    If Not businessEntity.HasPropertyChanged(_Property.PropertyDescriptor) Then
                        Me.LoadProperty(businessEntity, _Property, dataRecord)
                    End If
                Next
            End If
            Me.AfterItemLoadedStub(businessEntity, dataRecord)
            Return businessEntity
        End Function
        ''' <summary>
        ''' Replaces DBNull with the property's ValueIfNull before invoking the setter; other values
        ''' are passed through unchanged.
        ''' </summary>
        Private Sub LoadProperty(businessEntity As TBusinessEntity, loadProperty As SqlLoadBuilderProperty, dataRecord As IDataRecord)
            Dim dataRecordValue As Object = dataRecord.GetValue(loadProperty.Ordinal)
            If dataRecordValue Is DBNull.Value Then
                dataRecordValue = loadProperty.ValueIfNull
            End If
            loadProperty.SetAction.Invoke(businessEntity, dataRecordValue)
        End Sub
#End Region
#Region "Load Stubs"
#Region "InitialiseLoadBuilder"
        ''' <summary>
        ''' Stub order for LoadInternal: InitialiseLoadBuilder, BeforeLoadFromDatabase,
        ''' BeforeReadingSqlDataReader, BeforeBusinessEntityLoad, then Before and AfterItemLoaded
        ''' for each row. These are followed by AfterBusinessEntityLoad, AfterReadingSqlDataReader,
        ''' Before and AfterEndLoadData for each entity, and AfterLoadFromDatabase last.
        ''' </summary>
        Protected Friend Overridable Sub InitialiseLoadBuilder()
        End Sub
#End Region
#Region "BeforeLoadFromDatabase"
        Protected Overridable Sub BeforeLoadFromDatabaseStub(connection As SqlClient.SqlConnection)
        End Sub
#End Region
#Region "BeforeReadingSqlDataReader"
        Protected Overridable Sub BeforeReadingSqlDataReaderStub(dataReader As SqlClient.SqlDataReader)
        End Sub
#End Region
#Region "BeforeBusinessEntityLoad"
        Protected Overridable Sub BeforeBusinessEntityLoadStub()
        End Sub
#End Region
#Region "BeforeItemLoaded"
        Protected Overridable Sub BeforeItemLoadedStub(businessEntity As TBusinessEntity, dataRecord As IDataRecord)
        End Sub
#End Region
#Region "AfterItemLoaded"
        Protected Overridable Sub AfterItemLoadedStub(businessEntity As TBusinessEntity, dataRecord As IDataRecord)
        End Sub
#End Region
#Region "AfterBusinessEntityLoad"
        Protected Overridable Sub AfterBusinessEntityLoadStub()
        End Sub
#End Region
#Region "AfterReadingSqlDataReader"
        Protected Overridable Sub AfterReadingSqlDataReaderStub(dataReader As SqlClient.SqlDataReader)
        End Sub
#End Region
#Region "AfterLoadFromDatabase"
        Protected Overridable Sub AfterLoadFromDatabaseStub(connection As SqlClient.SqlConnection)
        End Sub
#End Region
#Region "BeforeEndLoadData"
        Protected Overridable Sub BeforeEndLoadDataStub(businessEntity As TBusinessEntity)
        End Sub
#End Region
#Region "AfterEndLoadData"
        Protected Overridable Sub AfterEndLoadDataStub(businessEntity As TBusinessEntity)
        End Sub
#End Region
#End Region
    End Class
#End Region
#End Region
#Region "Property Usage"
    ''' <summary>
    ''' Distinguishes a property that is visible to callers from one that takes part in persistence
    ''' and validation.
    ''' </summary>
    Public Enum IsPropertyUsedIntentEnum
        PropertyAccess = 0
        Persistence = 1
    End Enum
    ''' <summary>
    ''' Passes the PropertyAccess intent through IsPropertyUsed, which derived entities can
    ''' override.
    ''' </summary>
    Public Function IsPropertyAccessible(propertyDescriptor As BusinessEntityPropertyDescriptor) As Boolean
        Return IsPropertyUsed(propertyDescriptor, IsPropertyUsedIntentEnum.PropertyAccess)
    End Function
    Public Function IsPropertyPersisted(propertyDescriptor As BusinessEntityPropertyDescriptor) As Boolean
        Return IsPropertyUsed(propertyDescriptor, IsPropertyUsedIntentEnum.Persistence)
    End Function
    ''' <summary>
    ''' Defaults to the shared per-type lookup, so a class's static IsPropertyUsedInClass decides
    ''' unless an instance override does.
    ''' </summary>
    Protected Overridable Function IsPropertyUsed(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As IsPropertyUsedIntentEnum) As Boolean
        Return IsPropertyUsedInClass(Me.GetType, propertyDescriptor, intent)
    End Function
#End Region
#Region "User Permission functions"
#Region "Methods that do not rely on Permission Retriever to be Implemented"
#Region "CanCreateMe Method"
    ''' <summary>
    ''' All four helpers check the class-level permission for their request type through
    ''' CanAccessClass.
    ''' </summary>
    Protected Function CanCreateMe(permissionGroup As CsPermissionGroup) As Boolean
        Return Me.CanAccessClass(PermissionRequestEnum.Create)
    End Function
#End Region
#Region "CanDeleteMe Method"
    Protected Function CanDeleteMe(permissionGroup As CsPermissionGroup) As Boolean
        Return Me.CanAccessClass(PermissionRequestEnum.Delete)
    End Function
#End Region
#Region "CanEditMe Method"
    Protected Function CanEditMe(permissionGroup As CsPermissionGroup) As Boolean
        Return Me.CanAccessClass(PermissionRequestEnum.Edit)
    End Function
#End Region
#Region "CanViewMe Method"
    Protected Function CanViewMe(permissionGroup As CsPermissionGroup) As Boolean
        Return Me.CanAccessClass(PermissionRequestEnum.View)
    End Function
#End Region
#End Region
#Region "CanAddItemToList"
#Region "Expression Based"
    ''' <summary>
    ''' Determines if the given object can be added to the list that is identified by the property that is provided by the lambda expression.
    ''' </summary>
    Public Shared Function CanAddItemToList(lambda As Expression(Of Action)) As Boolean
        ' Expects a body such as Sub() owner.Items.Add(item). The method name is compared
        ' case-insensitively and anything other than "add" throws.
        Dim methodCallExpression As MethodCallExpression = DirectCast(lambda.Body, MethodCallExpression)
        If Not String.Equals(methodCallExpression.Method.Name, "add", StringComparison.CurrentCultureIgnoreCase) Then
            Throw New ArgumentException("Should call the ""Add"" method", "propertyLambda")
        End If

        Dim memberExpression As MemberExpression = DirectCast(methodCallExpression.Object, MemberExpression)
        ' The list property's owner and the item are evaluated from the expression tree;
        ' evaluation returns Nothing for unsupported node shapes, which leads to False.
        Dim listOwner As BusinessEntityBase = GetEntityFromExpression(Of BusinessEntityBase)(memberExpression.Expression)
        Dim propertyName As String = memberExpression.Member.Name

        Dim objectToAdd As Object = GetEntityFromExpression(Of Object)(methodCallExpression.Arguments.FirstOrDefault)
        Return CanAddItemToList(listOwner, objectToAdd, propertyName)
    End Function
#End Region
#Region "BusinessEntity and BusinessEntityPropertyDescriptor Based"
    ''' <summary>
    ''' Determines if the given object can be added to the list of the given name.
    ''' </summary>
    Public Shared Function CanAddItemToList(listOwner As BusinessEntityBase, objectToAdd As Object, propertyDescriptor As BusinessEntityPropertyDescriptor) As Boolean
        ' A missing owner or item yields False before any permission is consulted.
        If objectToAdd Is Nothing Or listOwner Is Nothing Then Return False

        Dim permissionTokens As List(Of PermissionToken) = GetPropertyPermissionTokens(propertyDescriptor.Name, listOwner.GetType)
        ' Passing the object with isValueSet True lets value-dependent permissions judge this
        ' particular item.
        Return listOwner.CanAccessProperty(permissionTokens, propertyDescriptor.Name, PermissionRequestEnum.AddToList, objectToAdd, True)
    End Function
    ''' <summary>
    ''' Determines if any item can be added to the list of the given name.
    ''' </summary>
    Public Shared Function CanAddItemToList(listOwner As BusinessEntityBase, propertyDescriptor As BusinessEntityPropertyDescriptor) As Boolean
        If listOwner Is Nothing Then Return False

        Dim permissionTokens As List(Of PermissionToken) = GetPropertyPermissionTokens(propertyDescriptor.Name, listOwner.GetType)
        ' With no item, isValueSet is False, so the check asks whether adding is allowed in
        ' general.
        Return listOwner.CanAccessProperty(permissionTokens, propertyDescriptor.Name, PermissionRequestEnum.AddToList, Nothing, False)
    End Function
#End Region
#Region "BusinessEntity and PropertyName Based"
    ''' <summary>
    ''' Determines if the given object can be added to the list of the given name.
    ''' </summary>
    Public Shared Function CanAddItemToList(listOwner As BusinessEntityBase, objectToAdd As Object, propertyName As String) As Boolean
        If objectToAdd Is Nothing Or listOwner Is Nothing Then Return False

        Dim permissionTokens As List(Of PermissionToken) = GetPropertyPermissionTokens(propertyName, listOwner.GetType)
        Return listOwner.CanAccessProperty(permissionTokens, propertyName, PermissionRequestEnum.AddToList, objectToAdd, True)
    End Function
    ''' <summary>
    ''' Determines if any item can be added to the list of the given name.
    ''' </summary>
    Public Shared Function CanAddItemToList(listOwner As BusinessEntityBase, propertyName As String) As Boolean
        If listOwner Is Nothing Then Return False

        Dim permissionTokens As List(Of PermissionToken) = GetPropertyPermissionTokens(propertyName, listOwner.GetType)
        Return listOwner.CanAccessProperty(permissionTokens, propertyName, PermissionRequestEnum.AddToList, Nothing, False)
    End Function
#End Region
#End Region
#Region "CanAddReference"
    ''' <summary>
    ''' Checks the class-level AddReference request on the referenced entity itself.
    ''' </summary>
    Public Shared Function CanAddReference(objectToReference As BusinessEntityBase) As Boolean
        Dim permissionTokens As List(Of ClassPermissionToken) = GetClassPermissionTokens(objectToReference.GetType)
        Return objectToReference.CanAccessClass(PermissionRequestEnum.AddReference)
    End Function
#End Region
#Region "CanRemoveItemFromList Methods"
#Region "Expression Based"
    ''' <summary>
    ''' Determines if the object, provided by the lambda expression, can be removed from the given list.
    ''' </summary>
    Public Shared Function CanRemoveItemFromList(lambda As Expression(Of Action)) As Boolean
        ' Mirror of CanAddItemToList for a body such as Sub() owner.Items.Remove(item); any other
        ' method name throws.
        Dim methodCallExpression As MethodCallExpression = DirectCast(lambda.Body, MethodCallExpression)
        If Not String.Equals(methodCallExpression.Method.Name, "remove", StringComparison.CurrentCultureIgnoreCase) Then
            Throw New ArgumentException("Should call the ""remove"" method", "propertyLambda")
        End If

        Dim memberExpression As MemberExpression = DirectCast(methodCallExpression.Object, MemberExpression)
        Dim listOwner As BusinessEntityBase = GetEntityFromExpression(Of BusinessEntityBase)(memberExpression.Expression)
        Dim propertyName As String = memberExpression.Member.Name

        ' The item is evaluated as a business entity; any other value becomes Nothing and so
        ' yields False.
        Dim objectToRemove As BusinessEntityBase = GetEntityFromExpression(Of BusinessEntityBase)(methodCallExpression.Arguments.FirstOrDefault)
        Return CanRemoveItemFromList(listOwner, objectToRemove, propertyName)
    End Function
#End Region
#Region "BusinessEntity and BusinessEntityPropertyDescriptor Based"
    ''' <summary>
    ''' Determines if the given object can be removed from the given list.
    ''' </summary>
    Public Shared Function CanRemoveItemFromList(listOwner As BusinessEntityBase, objectToRemove As BusinessEntityBase, propertyDescriptor As BusinessEntityPropertyDescriptor) As Boolean
        If objectToRemove Is Nothing Or listOwner Is Nothing Then Return False

        Dim permissionTokens As List(Of PermissionToken) = GetPropertyPermissionTokens(propertyDescriptor.Name, listOwner.GetType)
        Return listOwner.CanAccessProperty(permissionTokens, propertyDescriptor.Name, PermissionRequestEnum.RemoveFromList, objectToRemove, True)
    End Function
    ''' <summary>
    ''' Determines if the any object of may be removed from the given list.
    ''' </summary>
    Public Shared Function CanRemoveItemFromList(listOwner As BusinessEntityBase, propertyDescriptor As BusinessEntityPropertyDescriptor) As Boolean
        If listOwner Is Nothing Then Return False

        Dim permissionTokens As List(Of PermissionToken) = GetPropertyPermissionTokens(propertyDescriptor.Name, listOwner.GetType)
        Return listOwner.CanAccessProperty(permissionTokens, propertyDescriptor.Name, PermissionRequestEnum.RemoveFromList, Nothing, False)
    End Function
#End Region
#Region "BusinessEntity And Property Name Based"
    ''' <summary>
    ''' Determines if the given object can be removed from the collection.
    ''' </summary>
    Public Shared Function CanRemoveItemFromList(listOwner As BusinessEntityBase, objectToRemove As BusinessEntityBase, propertyName As String) As Boolean
        If objectToRemove Is Nothing Or listOwner Is Nothing Then Return False

        Dim permissionTokens As List(Of PermissionToken) = GetPropertyPermissionTokens(propertyName, listOwner.GetType)
        Return listOwner.CanAccessProperty(permissionTokens, propertyName, PermissionRequestEnum.RemoveFromList, objectToRemove, True)
    End Function
    ''' <summary>
    ''' Determines if any object may be removed from the given collection.
    ''' </summary>
    Public Shared Function CanRemoveItemFromList(listOwner As BusinessEntityBase, propertyName As String) As Boolean
        If listOwner Is Nothing Then Return False

        Dim permissionTokens As List(Of PermissionToken) = GetPropertyPermissionTokens(propertyName, listOwner.GetType)
        Return listOwner.CanAccessProperty(permissionTokens, propertyName, PermissionRequestEnum.RemoveFromList, Nothing, False)
    End Function
#End Region
#End Region
#Region "CanSetProperty Method"
    ''' <summary>
    ''' Returns true if the user can set a specific value to a specific property on a specific entity.
    ''' </summary>
    Public Shared Function CanSetProperty(businessEntity As BusinessEntityBase, propertyName As String, propertyValue As Object) As Boolean
        ' A Nothing entity yields False; otherwise the Set request is checked with this specific
        ' value.
        If businessEntity Is Nothing Then Return False

        Dim permissionTokens As List(Of PermissionToken) = GetPropertyPermissionTokens(propertyName, businessEntity.GetType)
        Return businessEntity.CanAccessProperty(permissionTokens, propertyName, PermissionRequestEnum.Set, propertyValue, True)
    End Function
    ''' <summary>
    ''' May return false if a value is required to determine if the user can set that property with that value. 
    ''' Returns true can set all values to that property.
    ''' </summary>
    Public Shared Function CanSetProperty(businessEntity As BusinessEntityBase, propertyName As String) As Boolean
        ' Checks Set without a value, so permissions that depend on the value cannot approve it
        ' here.
        If businessEntity Is Nothing Then Return False

        Dim permissionTokens As List(Of PermissionToken) = GetPropertyPermissionTokens(propertyName, businessEntity.GetType)
        Return businessEntity.CanAccessProperty(permissionTokens, propertyName, PermissionRequestEnum.Set, Nothing, False)
    End Function
    ''' <summary>
    ''' Returns true if the user can set a specific value to a specific property on a specific entity.
    ''' May return false if a value is required to determine if the user can set that property with that value. 
    ''' Returns true can set all values to that property.
    ''' Sets the value of the property as is.
    ''' (i.e. If the user can only set a property when Value = 1234 but the propertyValue = 9999 then CanSetProperty(BusinessEntity, PropertyName, 9999) = False even when CanSetProperty(BusinessEntity, PropertyName) = True
    ''' </summary>
    Public Shared Function CanSetProperty(propertyLambda As Expression(Of Action)) As Boolean
        ' Expects a body such as Sub() entity.Name = value, which is a set_Name call. The property
        ' is looked up on the setter's declaring type and the value is taken from the first
        ' argument.
        Dim methodCallExpression As MethodCallExpression = DirectCast(propertyLambda.Body, MethodCallExpression)
        Dim propertyInfo As PropertyInfo = methodCallExpression.Method.DeclaringType.GetProperty(methodCallExpression.Method.Name.Replace("set_", String.Empty))
        Dim propertyValue As Object = GetEntityFromExpression(Of Object)(methodCallExpression.Arguments.First)
        Return CanSetProperty(GetEntityFromExpression(Of BusinessEntityBase)(methodCallExpression.Object), propertyInfo.Name, propertyValue)
    End Function
#End Region
#Region "Can Set, Get or Edit Property Methods"
    ''' <summary>
    ''' Returns true if the user can Set a specific value to a specific property on a specific entity.
    ''' May return False if a value is required to determine if the user can set that property with that value. 
    ''' Returns true can set all values to that property.
    ''' Will strip off Members.
    ''' </summary>
    Public Shared Function CanSetProperty(Of TProperty)(propertyLambda As Expression(Of Func(Of TProperty))) As Boolean
        ' The three generic helpers share CanAccessPropertyFromFunctionLambda and differ only in
        ' the request type.
        Return CanAccessPropertyFromFunctionLambda(propertyLambda, PermissionRequestEnum.Set)
    End Function
    ''' <summary>
    ''' Returns true if the user can Get a specific value 
    ''' Will strip off Members.
    ''' </summary>
    Public Shared Function CanGetProperty(Of TProperty)(propertyLambda As Expression(Of Func(Of TProperty))) As Boolean
        Return CanAccessPropertyFromFunctionLambda(propertyLambda, PermissionRequestEnum.Get)
    End Function
    ''' <summary>
    ''' Returns true if the user can Get or Set a specific value 
    ''' Will strip off Members.
    ''' </summary>
    Public Shared Function CanEditProperty(Of TProperty)(propertyLambda As Expression(Of Func(Of TProperty))) As Boolean
        Return CanAccessPropertyFromFunctionLambda(propertyLambda, PermissionRequestEnum.Edit)
    End Function
    ''' <summary>
    ''' Will return false if a value is required to determine if the user can set that property with that value. 
    ''' Returns true can set all values to that property.
    ''' </summary>
    Public Shared Function CanEditProperty(businessEntity As BusinessEntityBase, propertyDescriptor As BusinessEntityPropertyDescriptor) As Boolean
        ' Forwards by descriptor Name to the string-based overload.
        Return CanEditProperty(businessEntity, propertyDescriptor.Name)
    End Function
    ''' <summary>
    ''' Returns true the user can set a specific value to a specific property on a specific entity.
    ''' </summary>
    Public Shared Function CanEditProperty(businessEntity As BusinessEntityBase, propertyDescriptor As BusinessEntityPropertyDescriptor, propertyValue As Object) As Boolean
        Return CanEditProperty(businessEntity, propertyDescriptor.Name, propertyValue)
    End Function
    ''' <summary> Will return false if a value is required to determine if the user can set that property with that value. 
    ''' Returns true can set all values to that property.
    ''' </summary>
    Public Shared Function CanEditProperty(businessEntity As BusinessEntityBase, propertyName As String) As Boolean
        ' Edit without a value, so value-specific permissions are not applied.
        If businessEntity Is Nothing Then Return False
        Dim permissionTokens As List(Of PermissionToken) = GetPropertyPermissionTokens(propertyName, businessEntity.GetType)
        Return businessEntity.CanAccessProperty(permissionTokens, propertyName, PermissionRequestEnum.Edit, Nothing, False)
    End Function
    ''' <summary>
    ''' Returns true if the user can set a specific value to a specific property on a specific entity.
    ''' </summary>
    Public Shared Function CanEditProperty(businessEntity As BusinessEntityBase, propertyName As String, propertyValue As Object) As Boolean
        If businessEntity Is Nothing Then Return False
        Dim permissionTokens As List(Of PermissionToken) = GetPropertyPermissionTokens(propertyName, businessEntity.GetType)
        Return businessEntity.CanAccessProperty(permissionTokens, propertyName, PermissionRequestEnum.Edit, propertyValue, True)
    End Function

    ''' <summary>
    ''' Parses either a plain property access, which gives no value, or a binary body. A binary
    ''' body's left side must be a conversion wrapping the property access, and its right side
    ''' supplies the value to test.
    ''' </summary>
    Private Shared Function CanAccessPropertyFromFunctionLambda(Of TProperty)(propertyLambda As Expression(Of Func(Of TProperty)), requestType As PermissionRequestEnum) As Boolean
        Dim memberExpression As MemberExpression = Nothing
        Dim propertyValue As Object = Nothing
        Dim isValueSet As Boolean
        If TypeOf propertyLambda.Body Is BinaryExpression Then
            Dim binaryExp As BinaryExpression = DirectCast(propertyLambda.Body, BinaryExpression)
            memberExpression = DirectCast(DirectCast(binaryExp.Left, UnaryExpression).Operand, MemberExpression)
            propertyValue = GetEntityFromExpression(Of Object)(binaryExp.Right)
            isValueSet = True
        Else
            memberExpression = DirectCast(propertyLambda.Body, MemberExpression)
        End If

        Dim propertyInfo As PropertyInfo = DirectCast(memberExpression.Member, PropertyInfo)
        ' The owning entity is evaluated from the expression; for Function() customer.Name this
        ' reads the captured customer variable. A Nothing owner yields False.
        Dim businessEntity As BusinessEntityBase = GetEntityFromExpression(Of BusinessEntityBase)(memberExpression.Expression)
        If businessEntity Is Nothing Then Return False
        Dim permissionTokens As List(Of PermissionToken) = GetPropertyPermissionTokens(propertyInfo)
        Return businessEntity.CanAccessProperty(permissionTokens, propertyInfo.Name, requestType, propertyValue, isValueSet)
    End Function

#Region "CanAccessProperty"
    ''' <summary>
    ''' Decides a property request. A type with its own retriever needs both business-rule
    ''' compliance and the retriever's permission. Otherwise the attribute tokens that respond to
    ''' the request must all authorise, and with no relevant token only the business rules apply.
    ''' </summary>
    Private Function CanAccessProperty(permissionTokens As List(Of PermissionToken), propertyName As String, requestType As PermissionRequestEnum, value As Object, isValueSet As Boolean) As Boolean
        Dim getPermissionAssister As Func(Of CsPermission, PropertyPermissionAssister) =
            Function(permission As CsPermission) As PropertyPermissionAssister
                Dim pa As New PropertyPermissionAssister(propertyName, permission, requestType)
                ' The value is attached only when one was supplied, so value-specific rules can
                ' tell "no value" apart from a Nothing value.
                If isValueSet Then pa.Value = value
                Return pa
            End Function
#Region "Permission Retriever Implemented"
        If Me.IsPermissionRetrieverImplemented Then
            Dim propertyPermissionAssister As PropertyPermissionAssister = getPermissionAssister(Nothing)
            Return Me.IsBusinessRuleCompliant(propertyPermissionAssister) AndAlso Me.HasPermissionToDoAction(propertyPermissionAssister)
        End If
#End Region
#Region "Permission Retriever Not Implemented"
        ' HasFlag keeps tokens whose response flags include every bit of the request; a token with
        ' no response value counts as responding to nothing.
        Dim relevantPermissionTokens As IEnumerable(Of PermissionToken) = permissionTokens.Where(Function(pt) pt.RespondToRequest.GetValueOrDefault.HasFlag(requestType))
        ' For Each [property], when the first element of the PermissionReference is equal to this property, 
        '   Returns a list, containing all the permission which respond to the PermissionRequestEnum.
        Dim relevantPermissions As IEnumerable(Of CsPermission) = relevantPermissionTokens.Select(Function(pt) CsPermission.GetPermissionFromCode(pt.PermissionCode)).Where(Function(p) p IsNot Nothing)
        ' Permission codes that do not resolve to a permission are dropped, and
        ' IsPermissionRelevant lets derived entities ignore more of them.
        Dim paList As List(Of PropertyPermissionAssister) = relevantPermissions.Select(getPermissionAssister).Where(Function(pa) IsPermissionRelevant(pa)).ToList
        If Not paList.Any Then
            ' With no relevant tokens the check runs with a Nothing permission, so only the
            ' business rules decide.
            Return Me.IsAuthorised(getPermissionAssister.Invoke(Nothing))
        Else
            ' For properties every relevant permission must authorise, unlike CanAccessMethod,
            ' which needs only one.
            Return paList.All(Function(pa) Me.IsAuthorised(pa))
        End If
#End Region
    End Function
#End Region
#End Region
#Region "CanAccessMethod"
    ''' <summary>
    ''' Evaluates the call's target object from the lambda and checks the method on that entity.
    ''' </summary>
    Public Shared Function CanAccessMethod(methodLambda As Expression(Of Action)) As Boolean
        Return CanAccessMethod(GetEntityFromExpression(Of BusinessEntityBase)(DirectCast(methodLambda.Body, MethodCallExpression).Object), methodLambda)
    End Function

    Public Shared Function CanAccessMethod(businessEntity As BusinessEntityBase, methodLambda As Expression(Of Action)) As Boolean
#Region "Parse Lambda"
        If businessEntity Is Nothing Then Return False
        Dim methodCallExpression As MethodCallExpression = DirectCast(methodLambda.Body, MethodCallExpression)
        Dim methodName As String = methodCallExpression.Method.Name
        ' Each argument expression is evaluated (Nothing for unsupported shapes), so business
        ' rules can inspect the actual arguments.
        Dim methodArguments As IEnumerable(Of Object) = methodCallExpression.Arguments.Select(Of Object)(Function(e) GetEntityFromExpression(Of Object)(e))
#End Region
        If businessEntity.IsPermissionRetrieverImplemented Then
            ' With a type-specific retriever, the method check needs both business-rule compliance
            ' and the retriever's permission.
            Dim methodPermissionAssister As New MethodPermissionAssister(methodName, Nothing, PermissionRequestEnum.Access) With {.Arguments = methodArguments.ToList}
            Return businessEntity.IsBusinessRuleCompliant(methodPermissionAssister) AndAlso businessEntity.HasPermissionToDoAction(methodPermissionAssister)
        End If

        Dim permissionTokens As IEnumerable(Of MethodPermissionToken) = GetMethodPermissionTokens(methodCallExpression.Method)
        Dim requestType As PermissionRequestEnum = PermissionRequestEnum.Access
#Region "Permission Retriever Not Implemented (Legacy)"
        ' For Each [property], when the first element of the PermissionReference is equal to this property, 
        '   Returns a list, containing all the permission which respond to the PermissionRequestEnum.
        Dim relevantPermissionTokens As IEnumerable(Of MethodPermissionToken) = permissionTokens.Where(Function(pt) pt.RespondToRequest.GetValueOrDefault.HasFlag(requestType))
        Dim relevantPermissions As IEnumerable(Of CsPermission) = relevantPermissionTokens.Select(Function(pt) CsPermission.GetPermissionFromCode(pt.PermissionCode)).Where(Function(p) p IsNot Nothing)

        Dim pList As List(Of MethodPermissionAssister) = relevantPermissions.Select(
            Function(p) New MethodPermissionAssister(methodName, p, requestType) With {.Arguments = methodArguments.ToList}).Where(
            Function(pa) businessEntity.IsPermissionRelevant(pa)).ToList()
        If Not pList.Any Then
            Return businessEntity.IsAuthorised(New MethodPermissionAssister(methodName, Nothing, requestType) With {.Arguments = methodArguments.ToList})
        Else
            ' For methods any single authorising permission is enough, while property and class
            ' checks require all of them.
            Return pList.Any(Function(pa) businessEntity.IsAuthorised(pa))
        End If
#End Region
    End Function
#End Region
#End Region
#Region "Permission Properties"
#Region "Calculating Permissions For Properties"
    ''' <summary>
    ''' Caches compiled member readers by declaring type and member name, so repeated permission
    ''' checks avoid compiling expressions again.
    ''' </summary>
    Private Shared s_EntityDelegateDictionary As New ConcurrentDictionary(Of String, Func(Of Object, Object))

    ''' <summary>
    ''' Reads a field or property named in an expression. A static member has no target expression,
    ''' so its reader is invoked with Nothing.
    ''' </summary>
    Private Shared Function GetEntityFromMemberExpression(memberExpression As MemberExpression) As Object
        Dim memberType As Type = If(memberExpression.Expression, memberExpression).Type
        Dim expressionKey As String = memberType.ToString & "." & memberExpression.Member.Name
        Dim propertyDelegate As Func(Of Object, Object) = Nothing
        If Not s_EntityDelegateDictionary.TryGetValue(expressionKey, propertyDelegate) Then
            Dim entityParam As ParameterExpression = Expression.Parameter(GetType(Object))
            ' Builds a delegate that casts the object argument to the declaring type, reads the
            ' member and boxes the result.
            propertyDelegate = Expression.Lambda(Of Func(Of Object, Object))(
                Expression.Convert(
                    Expression.MakeMemberAccess(If(memberExpression.Expression Is Nothing, Nothing, Expression.Convert(entityParam, memberType)), memberExpression.Member), GetType(Object)),
                entityParam).Compile
            s_EntityDelegateDictionary.TryAdd(expressionKey, propertyDelegate)
        End If
        ' Evaluates the inner target first. For a captured variable, the target is the closure
        ' constant and this reads the variable's field from it.
        Return If(memberExpression.Expression Is Nothing,
                    propertyDelegate.Invoke(Nothing),
                    propertyDelegate.Invoke(GetEntityFromExpression(Of Object)(memberExpression.Expression)))
    End Function
    Private Shared Function GetEntityFromUnaryExpression(unaryExpression As UnaryExpression) As Object
        Return GetEntityFromExpression(Of Object)(unaryExpression.Operand)
    End Function
    ''' <summary>
    ''' Evaluates constants, member reads, conversions and object creations; any other node shape
    ''' yields Nothing. A result that is not a TEntity is also returned as Nothing.
    ''' </summary>
    Private Shared Function GetEntityFromExpression(Of TEntity)(valueExpression As Expression) As TEntity
        Dim entity As Object = Nothing
        If TypeOf valueExpression Is ConstantExpression Then
            entity = DirectCast(valueExpression, ConstantExpression).Value
        ElseIf TypeOf valueExpression Is MemberExpression Then
            entity = GetEntityFromMemberExpression(DirectCast(valueExpression, MemberExpression))
        ElseIf TypeOf valueExpression Is UnaryExpression Then
            entity = GetEntityFromUnaryExpression(DirectCast(valueExpression, UnaryExpression))
        ElseIf TypeOf valueExpression Is NewExpression Then
            ' A New expression is compiled and run on each call, so every call constructs a fresh
            ' object.
            entity = Expression.Lambda(Of Func(Of TEntity))(Expression.Convert(valueExpression, GetType(TEntity))).Compile.Invoke()
        End If
        Return If(TypeOf entity Is TEntity, DirectCast(entity, TEntity), Nothing)
    End Function
#End Region
    ' Permission Retriever 
#Region "GetPermissionRetriever Method"
    ''' <summary>
    ''' One retriever per runtime type, created by the first instance of that type to ask for it and
    ''' shared by all later instances. GetOrAdd may run the factory more than once under contention,
    ''' but only one result is kept.
    ''' </summary>
    Public Shared Function GetPermissionRetriever(businessEntity As BusinessEntityBase) As PermissionRetriever
        Static s_RetrieverDictionary As New ConcurrentDictionary(Of Type, PermissionRetriever)
        Return s_RetrieverDictionary.GetOrAdd(businessEntity.GetType, Function(t) businessEntity.GetNewPermissionRetriever)
    End Function
    Public Function GetPermissionRetriever() As PermissionRetriever
        Return GetPermissionRetriever(Me)
    End Function

    ''' <summary>
    ''' Override to exclude permissions that do not apply to this entity; excluded tokens count as
    ''' absent.
    ''' </summary>
    Protected Overridable Function IsPermissionRelevant(permissionAssister As PermissionAssister) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Fails when a permission is named, a permission group exists and the group lacks it.
    ''' Otherwise only the business rules decide; with the base group of Nothing, permissions are
    ''' never checked here.
    ''' </summary>
    Private Function IsAuthorised(Of TPermissionAssister As PermissionAssister)(permissionAssister As TPermissionAssister) As Boolean
        If permissionAssister.Permission IsNot Nothing AndAlso Me.GetCalculatablePermissionGroup IsNot Nothing AndAlso Not Me.GetCalculatablePermissionGroup.HasPermission(permissionAssister.Permission) Then Return False
        If Not Me.IsBusinessRuleCompliant(DirectCast(permissionAssister, PermissionAssister)) Then Return False
        Return True
    End Function
    Protected Overridable Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' With no permission group the action is allowed; otherwise the retriever names the required
    ''' permission, and Nothing from it also allows the action.
    ''' </summary>
    Private Function HasPermissionToDoAction(permissionAssister As PermissionAssister) As Boolean
        If Me.GetCalculatablePermissionGroup Is Nothing Then Return True
        Dim stPermission As CsPermission = GetPermissionRetriever(Me).GetPermission(Me, permissionAssister.PermissionRequest, permissionAssister)
        Return stPermission Is Nothing OrElse Me.GetCalculatablePermissionGroup.HasPermission(stPermission)
    End Function
    ''' <summary>
    ''' The default retriever type also acts as the marker meaning "not implemented"; see
    ''' IsPermissionRetrieverImplemented.
    ''' </summary>
    Protected Overridable Function GetNewPermissionRetriever() As PermissionRetriever
        Return New PermissionRetriever(Of BusinessEntityBase)
    End Function

    ''' <summary>
    ''' True only when this type's cached retriever is of a different type from the default, which
    ''' sends checks down the retriever path instead of the attribute tokens.
    ''' </summary>
    Private Function IsPermissionRetrieverImplemented() As Boolean
        Return GetPermissionRetriever(Me).GetType IsNot GetType(PermissionRetriever(Of BusinessEntityBase))
    End Function
#End Region
    ''' <summary>
    ''' The base returns Nothing, which turns off permission-group checks in IsAuthorised and
    ''' HasPermissionToDoAction.
    ''' </summary>
    Protected Overridable Function GetCalculatablePermissionGroup() As CsPermissionGroup
        Return Nothing
    End Function
#Region "Permission Token functions"
    ''' <summary>
    ''' One cache shared by property, method and class tokens, keyed by the type's full name, with
    ''' ".member" appended for members.
    ''' </summary>
    Private Shared s_PermissionTokenDictionary As New ConcurrentDictionary(Of String, List(Of PermissionToken))
    Private Shared Function GetPropertyPermissionTokens(propertyInfo As PropertyInfo) As List(Of PermissionToken)
        Dim entityType As String = propertyInfo.DeclaringType.FullName
        Dim propertyName As String = propertyInfo.Name
        Dim combinationKey As String = entityType & "." & propertyName
        Dim permissionTokens As List(Of PermissionToken) = Nothing
        If Not s_PermissionTokenDictionary.TryGetValue(combinationKey, permissionTokens) Then
            ' Reads inherited attributes as well, and caches even an empty list so that the lookup
            ' is not repeated.
            permissionTokens = Attribute.GetCustomAttributes(propertyInfo, True).OfType(Of PermissionToken).ToList
            s_PermissionTokenDictionary.TryAdd(combinationKey, permissionTokens)
        End If
        Return permissionTokens
    End Function
    Private Shared Function GetPropertyPermissionTokens(propertyName As String, type As Type) As List(Of PermissionToken)
        Dim entityType As String = type.FullName
        Dim combinationKey As String = entityType & "." & propertyName
        Dim permissionTokens As List(Of PermissionToken) = Nothing
        If Not s_PermissionTokenDictionary.TryGetValue(combinationKey, permissionTokens) Then
            Dim propertyInfo As PropertyInfo = type.GetProperty(propertyName, BindingFlags.DeclaredOnly Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
            ' When the property is not declared on this type, the search moves to the base type,
            ' and the result is cached under this type's key as well.
            permissionTokens = If(propertyInfo IsNot Nothing, GetPropertyPermissionTokens(propertyInfo), GetPropertyPermissionTokens(propertyName, type.BaseType))
            s_PermissionTokenDictionary.TryAdd(combinationKey, permissionTokens)
        End If
        Return permissionTokens
    End Function
    Private Shared Function GetMethodPermissionTokens(methodInfo As MethodInfo) As List(Of MethodPermissionToken)
        Dim entityType As String = methodInfo.DeclaringType.FullName
        Dim methodName As String = methodInfo.Name
        Dim combinationKey As String = entityType & "." & methodName
        Dim permissionTokens As List(Of PermissionToken) = Nothing
        If Not s_PermissionTokenDictionary.TryGetValue(combinationKey, permissionTokens) Then
            ' Caches every PermissionToken on the method and then filters to MethodPermissionToken
            ' on each call.
            permissionTokens = methodInfo.GetCustomAttributes(True).OfType(Of PermissionToken).ToList
            s_PermissionTokenDictionary.TryAdd(combinationKey, permissionTokens)
        End If
        Return permissionTokens.OfType(Of MethodPermissionToken).ToList
    End Function
    Private Shared Function GetClassPermissionTokens(classType As Type) As List(Of ClassPermissionToken)
        Dim combinationKey As String = classType.FullName
        Dim permissionTokens As List(Of PermissionToken) = Nothing
        If Not s_PermissionTokenDictionary.TryGetValue(combinationKey, permissionTokens) Then
            ' Same caching for class attributes, keyed by the full type name alone and filtered to
            ' ClassPermissionToken on return.
            permissionTokens = classType.GetCustomAttributes(True).OfType(Of PermissionToken).ToList
            s_PermissionTokenDictionary.TryAdd(combinationKey, permissionTokens)
        End If
        Return permissionTokens.OfType(Of ClassPermissionToken).ToList
    End Function
#End Region
#End Region
#Region "Class Permission functions"
#Region "CanSaveMe Method"
    Private Function CanAccessClass(requestType As PermissionRequestEnum) As Boolean
#Region "Permission Retriever Implemented"
        ' Class checks follow the property pattern: a type-specific retriever needs business rules
        ' plus the retriever's permission.
        If IsPermissionRetrieverImplemented() Then
            Dim classPermissionAssister As New ClassPermissionAssister(Me.GetType.Name, Nothing, requestType)
            Return Me.IsBusinessRuleCompliant(classPermissionAssister) AndAlso Me.HasPermissionToDoAction(classPermissionAssister)
        End If
#End Region
#Region "Permission Retriever Not Implemented"
        ' Keeps class tokens that respond to the request and resolve to a permission that
        ' IsPermissionRelevant accepts; all of them must then authorise.
        Dim passedClassPermissionAssisters As List(Of ClassPermissionAssister) = GetClassPermissionTokens(Me.GetType).Where(Function(pt) pt.RespondToRequest.GetValueOrDefault.HasFlag(requestType)).Select(Function(pt) CsPermission.GetPermissionFromCode(pt.PermissionCode)).Where(Function(p) p IsNot Nothing).Select(Function(e) New ClassPermissionAssister(Me.GetType.Name, e, requestType)).Where(Function(pa) IsPermissionRelevant(pa)).ToList

        If Not passedClassPermissionAssisters.Any Then
            Return Me.IsAuthorised(New ClassPermissionAssister(Me.GetType.Name, Nothing, requestType))
        Else
            Return passedClassPermissionAssisters.All(Function(pa) Me.IsAuthorised(pa))
        End If
#End Region
    End Function
#End Region
#Region "Static Class Permission Methods"
    ''' <summary>
    ''' Finds the non-public static IsPropertyUsedInClass visible on the given type, compiles a call
    ''' to it and caches the delegate per type. A derived class that declares its own shared method
    ''' with that signature changes the answer for its type.
    ''' </summary>
    Public Shared Function IsPropertyUsedInClass(classType As Type, propertyDescriptor As BusinessEntityPropertyDescriptor, intent As IsPropertyUsedIntentEnum) As Boolean
        Static s_IsPropertyUsedMethodDictionary As New ConcurrentDictionary(Of Type, Func(Of BusinessEntityPropertyDescriptor, IsPropertyUsedIntentEnum, Boolean))
        Dim isPropertyUsedMethod As Func(Of BusinessEntityPropertyDescriptor, IsPropertyUsedIntentEnum, Boolean) = Nothing
        If Not s_IsPropertyUsedMethodDictionary.TryGetValue(classType, isPropertyUsedMethod) Then
            ' The NonPublic flag leaves out this public three-argument overload; FlattenHierarchy
            ' lets the protected base method be found from a derived type.
            Dim isPropertyUsedMethodInfo As MethodInfo = classType.GetMethod("IsPropertyUsedInClass", BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.FlattenHierarchy)
            Dim bedParam As ParameterExpression = Expression.Parameter(GetType(BusinessEntityPropertyDescriptor))
            Dim intentParam As ParameterExpression = Expression.Parameter(GetType(IsPropertyUsedIntentEnum))
            isPropertyUsedMethod = Expression.Lambda(Of Func(Of BusinessEntityPropertyDescriptor, IsPropertyUsedIntentEnum, Boolean))(
                Expression.Call(isPropertyUsedMethodInfo, bedParam, intentParam), bedParam, intentParam).Compile
            s_IsPropertyUsedMethodDictionary.TryAdd(classType, isPropertyUsedMethod)
        End If
        Return isPropertyUsedMethod.Invoke(propertyDescriptor, intent)
    End Function
    ''' <summary>
    ''' The base answer excludes only SynchronisedByGateway, so validators and the legacy checks
    ''' skip that property and treat every other one as used.
    ''' </summary>
    Protected Shared Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As IsPropertyUsedIntentEnum) As Boolean
        If propertyDescriptor Is SynchronisedByGatewayDescriptor Then Return False

        Return True
    End Function

#End Region
#End Region
#Region "Singleton Safe Invoke Action"
    ''' <summary>
    ''' Process-wide hook shared by every entity. When it is set, SafeInvoke hands the action and
    ''' the wait flag to it.
    ''' </summary>
    Public Shared Property SafeInvokeAction As Action(Of Action, Boolean)
    Protected Sub SafeInvoke(actionToSafeInvoke As Action, Optional waitForCompletion As Boolean = False)
        If SafeInvokeAction IsNot Nothing Then
            SafeInvokeAction.Invoke(actionToSafeInvoke, waitForCompletion)
        Else
            ' Without a hook the action runs inline and synchronously, so waitForCompletion has no
            ' effect.
            actionToSafeInvoke.Invoke()
        End If
    End Sub
#End Region
#Region "Options Static Pattern Save to clear essentials, reduces database round trips"
    ''' <summary>
    ''' The static local creates one base options object on first call, and its constructor
    ''' registers it in s_OptionsList.
    ''' </summary>
    Public Shared Function Options() As BusinessEntityBaseOptions
        Static s_Options As New BusinessEntityBaseOptions()
        Return s_Options
    End Function

    Public Class BusinessEntityBaseOptions
        Protected Friend Sub New()
            ' Every options object, including derived ones, registers itself on construction so
            ' that InvalidatePersistedData can reach it.
            s_OptionsList.Add(Me)
        End Sub

        Public Overridable Sub InvalidatePersistedData()
        End Sub
    End Class
    Private Shared s_OptionsList As New List(Of BusinessEntityBaseOptions)
    ''' <summary>
    ''' Calls InvalidatePersistedData on every options object constructed so far; the base
    ''' implementation does nothing.
    ''' </summary>
    Protected Shared Sub InvalidatePersistedData()
        For Each business As BusinessEntityBaseOptions In s_OptionsList
            business.InvalidatePersistedData()
        Next
    End Sub
#End Region
End Class
