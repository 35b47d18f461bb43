Imports MIVETIA.MaxxClient.List
Imports System.Xml

Namespace Query

    ''' <summary>
    ''' Represents a parameter for a SharePoint query.
    ''' </summary>
    Public Class QueryParameter

#Region "PublicParameters"

        ''' <summary>
        ''' Initializes a new instance of the parameter <see cref="MIVETIA.MaxxClient.Query.QueryParameter"/> class.
        ''' </summary>
        Friend Sub New()

        End Sub

        ''' <summary>
        ''' Initializes a new instance of the parameter <see cref="MIVETIA.MaxxClient.Query.QueryParameter"/> class.
        ''' </summary>
        ''' <param name="field">Targeted field.</param>
        Public Sub New(field As FieldDefinition)
            ' Key is taken from the field name. A field given as Nothing fails here.
            _Key = field.Name
            _Field = field
        End Sub

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Initializes a new instance of the parameter <see cref="MIVETIA.MaxxClient.Query.QueryParameter"/> class.
        ''' </summary>
        ''' <param name="key">Name of the targeted field.</param>
        ''' <param name="isSystemField">Value indicating whether the field is a SharePoint system field.</param>
        Friend Sub New(key As String, isSystemField As Boolean)
            ' No FieldDefinition is set here, so Field stays Nothing. Type lookups for system
            ' fields go by Key alone.
            _Key = key
            Me.IsSystemField = isSystemField
        End Sub

#End Region

#Region "PublicMethods"

        ''' <summary>
        ''' Value for parameter.
        ''' </summary>
        Public Property Value As Object = Nothing

        ''' <summary>
        ''' Comparison operation of parameter.
        ''' </summary>
        Public Property [Operator] As QueryOperator = QueryOperator.Equal

        ''' <summary>
        ''' Condition how the parameter is related to the following parameter in a list using 'AND' or 'OR'.
        ''' </summary>
        Public Property Condition As ParameterCondition = ParameterCondition.And

        ''' <summary>
        ''' Value indicating whether the field is a SharePoint system field.
        ''' </summary>
        Friend ReadOnly IsSystemField As Boolean = False

        ''' <summary>
        ''' Name of the targeted field.
        ''' </summary>
        Public ReadOnly Property Key As String = Nothing

        ''' <summary>
        ''' Gets or sets the list of grouped query parameters.
        ''' </summary>
        Public Property ParameterGroup As New List(Of QueryParameter)

        ''' <summary>
        ''' Targeted field.
        ''' </summary>
        Private ReadOnly Property Field As FieldDefinition

#End Region

#Region "PrivateMethods"

        ''' <summary>
        ''' Gets the value of the parameter as <see cref="System.Xml.XmlElement"/>.
        ''' </summary>
        ''' <param name="document">The parent <see cref="System.Xml.XmlDocument"/> object.</param>
        ''' <returns>Value of the parameter as <see cref="System.Xml.XmlElement"/>.</returns>
        Private Function GetXmlElement(document As XmlDocument) As XmlElement
            ' A parameter must be either a system field, a defined field or a group before any XML
            ' can be built from it.
            If IsSystemField = False AndAlso Field Is Nothing AndAlso Me.ParameterGroup.Count = 0 Then Throw New InvalidOperationException("Neither 'IsSystemField' nor 'Field' nor 'ParameterGroup' has been defined.")

            ' A group takes precedence: this parameter's own Key, Operator and Value are ignored.
            ' A group with a single entry returns that entry's element with no And/Or wrapper.
            If Me.ParameterGroup.Count > 0 Then
                Dim firstParameter As QueryParameter = Me.ParameterGroup.Item(0)
                Dim secondParameter As QueryParameter = Nothing
                If Me.ParameterGroup.Count > 1 Then secondParameter = Me.ParameterGroup.Item(1)
                Return CreateOperatorsXmlElement(document, firstParameter, secondParameter, Me.ParameterGroup)
            End If

            Dim comparisonOperator As XmlElement = Me.CreateComparisonOperatorElement(document)

            Dim fieldReference As XmlElement = document.CreateElement("FieldRef")
            Dim fieldNameAttribute As XmlAttribute = document.CreateAttribute("Name")
            fieldNameAttribute.Value = Me.Key
            fieldReference.Attributes.Append(fieldNameAttribute)
            comparisonOperator.AppendChild(fieldReference)

            ' IsNull and IsNotNull take only the FieldRef, so Value is ignored for them.
            If Me.Operator <> QueryOperator.IsNull And Me.Operator <> QueryOperator.IsNotNull Then

                Dim valueNode As XmlElement = document.CreateElement("Value")
                Dim typeAttribute As XmlAttribute = document.CreateAttribute("Type")
                typeAttribute.Value = Me.GetTypeXml
                valueNode.Attributes.Append(typeAttribute)

                Dim queryValueType As Type = Me.GetSystemType

                ' Value must be set for these types. A Value of Nothing fails on ToString.
                If queryValueType Is GetType(String) OrElse queryValueType Is GetType(Integer) Then
                    valueNode.InnerText = Me.Value.ToString

                ElseIf queryValueType Is GetType(Boolean) Then
                    ' Booleans are written as "1" or "0". A Value of Nothing converts to False, so
                    ' it gives "0".
                    valueNode.InnerText = IIf(Convert.ToBoolean(Me.Value), "1", "0").ToString

                ElseIf queryValueType Is GetType(Date) Then
                    ' IncludeTimeValue FALSE makes the comparison use the date part only.
                    Dim includeTimeValue As XmlAttribute = document.CreateAttribute("IncludeTimeValue")
                    includeTimeValue.Value = "FALSE"
                    valueNode.Attributes.Append(includeTimeValue)

                    valueNode.InnerText = CDate(Me.Value).ToString("yyyy-MM-ddTHH:mm:ssZ")

                Else
                    ' Only String, Integer, Boolean and Date values are serialised. Any other
                    ' resolved type throws here.
                    Throw New NotImplementedException()

                End If

                comparisonOperator.AppendChild(valueNode)

            End If

            Return comparisonOperator
        End Function

        ''' <summary>
        ''' Gets a value indicating the <see cref="System.Type">Type</see> of the parameter.
        ''' </summary>
        ''' <returns>Parameter <see cref="System.Type">Type</see>.</returns>
        Private Function GetSystemType() As Type
            ' The system-field keys accepted here must match those in GetTypeXml. A key missing
            ' from either list throws.
            If Me.IsSystemField Then
                Select Case Me.Key
                    Case "Created", "Modified"
                        Return GetType(Date)
                    Case "Author", "Editor", "FileLeafRef", "File_x0020_Type", "FSObjType", "TaxKeyword"
                        Return GetType(String)
                    Case "ID"
                        Return GetType(Integer)
                    Case Else
                        Throw New InvalidOperationException(String.Format("Query parameter for field '{0}' not supported.", Key))
                End Select

            Else
                ' Only reached when Field is set. Parameters built with the Friend system-field
                ' constructor and IsSystemField False have no Field and would not get here past
                ' the guard in GetXmlElement.
                Select Case Field.Type
                    Case FieldType.Boolean
                        Return GetType(Boolean)
                    Case FieldType.DateTime
                        Return GetType(Date)
                    Case FieldType.Text, FieldType.Reference, FieldType.ReferenceMulti, FieldType.Choice, FieldType.PeopleAndGroups
                        Return GetType(String)
                    Case FieldType.Guid
                        Return GetType(Guid)
                    Case FieldType.Integer
                        Return GetType(Integer)
                    Case FieldType.Number
                        Return GetType(Decimal)
                    Case Else
                        Throw New InvalidOperationException(String.Format("Query parameter for type '{0}' not supported.", Field.Type))
                End Select

            End If
        End Function

        ''' <summary>
        ''' Gets a value indicating the <see cref="System.String"/> type used in CAML-Query.
        ''' </summary>
        Private Function GetTypeXml() As String
            If Me.IsSystemField Then
                Select Case Me.Key
                    Case "Created", "Modified"
                        Return "DateTime"
                    Case "Author", "Editor"
                        Return "User"
                    Case "FileLeafRef"
                        Return "File"
                    Case "File_x0020_Type"
                        Return "Text"
                    Case "FSObjType"
                        Return "Lookup"
                    Case "ID"
                        Return "Counter"
                    Case "TaxKeyword"
                        Return "TaxonomyFieldTypeMulti"
                    Case Else
                        Throw New InvalidOperationException(String.Format("Query parameter for field '{0}' not supported.", Key))
                End Select

            Else
                ' Non-system fields take their CAML type name from the field definition.
                Return Field.GetTypeXml

            End If
        End Function

        ''' <summary>
        ''' Creates the comparison operator as <see cref="System.Xml.XmlElement"/>.
        ''' </summary>
        ''' <param name="document">The parent <see cref="System.Xml.XmlDocument"/> object.</param>
        ''' <returns>Comparison operator as <see cref="System.Xml.XmlElement"/>.</returns>
        Private Function CreateComparisonOperatorElement(document As XmlDocument) As XmlElement
            Select Case Me.Operator
                Case QueryOperator.Equal
                    Return document.CreateElement("Eq")
                Case QueryOperator.NotEqual
                    Return document.CreateElement("Neq")
                Case QueryOperator.IsNull
                    Return document.CreateElement("IsNull")
                Case QueryOperator.IsNotNull
                    Return document.CreateElement("IsNotNull")
                Case QueryOperator.BeginsWith
                    Return document.CreateElement("BeginsWith")
                Case QueryOperator.Contains
                    Return document.CreateElement("Contains")
                Case QueryOperator.GreaterThan
                    Return document.CreateElement("Gt")
                Case QueryOperator.GreaterThanOrEqual
                    Return document.CreateElement("Geq")
                Case QueryOperator.LowerThan
                    Return document.CreateElement("Lt")
                Case QueryOperator.LowerThanOrEqual
                    Return document.CreateElement("Leq")
                Case Else
                    ' Also reached if an undefined value is cast to QueryOperator.
                    Throw New InvalidOperationException(String.Format("Invalid operator-Parameter '{0}'", Me.Operator))
            End Select
        End Function

        ''' <summary>
        ''' Creates a <see cref="System.Xml.XmlElement"/> containing XMLs joined by logical operators.
        ''' </summary>
        ''' <param name="document">The parent <see cref="System.Xml.XmlDocument"/> object.</param>
        ''' <param name="firstParameter">First <see cref="MIVETIA.MaxxClient.Query.QueryParameter">QueryParameter</see> to be added.</param>
        ''' <param name="secondParameter">Second <see cref="MIVETIA.MaxxClient.Query.QueryParameter">QueryParameter</see> to be added.</param>
        ''' <param name="parameterList">List of <see cref="MIVETIA.MaxxClient.Query.QueryParameter">QueryParameters</see> imaginary added.</param>
        ''' <returns>The first <see cref="System.Xml.XmlElement"/>.</returns>
        Friend Shared Function CreateOperatorsXmlElement(document As XmlDocument, firstParameter As QueryParameter, secondParameter As QueryParameter, parameterList As List(Of QueryParameter)) As XmlElement
            ' The list is folded into right-nested pairs. Each parameter's Condition joins it to
            ' the next one, and the last parameter's Condition is never read. Example: A(And),
            ' B(Or), C gives <And>A<Or>B C</Or></And>, so B and C are grouped before A.
            If secondParameter Is Nothing Then
                Return firstParameter.GetXmlElement(document)

            Else
                Dim logicalOperator As XmlElement

                Select Case firstParameter.Condition
                    Case ParameterCondition.And
                        logicalOperator = document.CreateElement("And")
                    Case ParameterCondition.Or
                        logicalOperator = document.CreateElement("Or")
                    Case Else
                        Throw New InvalidOperationException("Unexpected parameter condition.")
                End Select

                logicalOperator.AppendChild(firstParameter.GetXmlElement(document))

                ' Position is found by reference and IndexOf. Each parameter instance must appear
                ' only once in parameterList, and secondParameter must come from it.
                If secondParameter Is parameterList.Last Then
                    logicalOperator.AppendChild(secondParameter.GetXmlElement(document))

                Else
                    Dim thirdParameter As QueryParameter = parameterList.Item(parameterList.IndexOf(secondParameter) + 1)
                    logicalOperator.AppendChild(CreateOperatorsXmlElement(document, secondParameter, thirdParameter, parameterList))

                End If

                Return logicalOperator

            End If
        End Function

#End Region

    End Class
End Namespace
