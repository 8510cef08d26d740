' Copies values from one object's public fields and properties onto another by reflection, steered
' by a clsGenericMapperAttribute on each source member. Map walks the source members: list-valued
' ones go to MapMembers, which builds a fresh list or array of target items and maps each element
' recursively, and the rest go to MapMember, which either recurses into a nested object or finds a
' target member by name, optionally replaces the value through a parameter or table lookup,
' converts it and assigns it. The member lists for the current source and target types sit in two
' shared fields that recursive calls overwrite, so Map re-reads them after each member. Failed
' lookups become messages in _sExceptions, while exceptions caught in Map and ConvertType go to
' the connection's error handler.
Imports System.Reflection
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

Public Class clsGenericMapper

	''' <summary>
	''' Public members of the source type currently being mapped; replaced by GetMappingProperties
	''' whenever a nested Map call switches types.
	''' </summary>
	Private _sourceProperties As New List(Of MemberInfo)
	Private _targetProperties As New List(Of MemberInfo)
	Private _typConnection As IConnectionVars
	''' <summary>
	''' Nothing in this class clears the list, so messages pile up across every Map call made on the
	''' same instance.
	''' </summary>
	Public _sExceptions As List(Of String)

	Public Sub New(typConnection As IConnectionVars)
		_typConnection = typConnection
		_sExceptions = New List(Of String)
	End Sub

	''' <summary>
	''' Returns True when either object is Nothing; otherwise the result is the AND of every
	''' member's result. Each call runs before the AndAlso, so one failure does not stop the
	''' remaining members from being mapped.
	''' </summary>
	Public Function Map(sourceObject As Object, TargetObject As Object, Optional bSkipUnsuppliedValues As Boolean = False) As Boolean
		Dim bSuccess As Boolean = True
		If IsNothing(sourceObject) OrElse IsNothing(TargetObject) Then Return bSuccess

		Try
			GetMappingProperties(sourceObject, TargetObject)

			For Each sourceField As MemberInfo In _sourceProperties
				' GetMapperAttribute never returns Nothing, so bIgnore can be read without a
				' check.
				Dim typMapperAttribute As clsGenericMapperAttribute = GetMapperAttribute(sourceField)
				' Arrays and List(Of T) values implement IList, but String does not, so text
				' values take the single-member route.
				Dim sTargetValues As IList = TryCast(GetValue(sourceField, sourceObject), IList)

				If Not typMapperAttribute.bIgnore Then
					If Not IsNothing(sTargetValues) Then
						bSuccess = MapMembers(sourceObject, TargetObject, sourceField, typMapperAttribute, bSkipUnsuppliedValues) AndAlso bSuccess
					Else
						bSuccess = MapMember(sourceObject, TargetObject, sourceField, typMapperAttribute, bSkipUnsuppliedValues) AndAlso bSuccess
					End If
					' Recursive Map calls inside MapMembers or MapMember replace the cached lists
					' with the nested types' members, so they are restored here before the next
					' member searches _targetProperties.
					GetMappingProperties(sourceObject, TargetObject)
				End If
			Next

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			bSuccess = False
		End Try

		Return bSuccess
	End Function

	''' <summary>
	''' A member inherited from a base class reports the base as its DeclaringType, and a type with
	''' no public members leaves its list empty; in both cases the lists are rebuilt on every call.
	''' </summary>
	Private Sub GetMappingProperties(sourceObject As Object, TargetObject As Object)

		' The cache is keyed on the source and target types, checked through the first cached
		' member's declaring type. Both member lists are re-read together.
		If _sourceProperties.Any = False OrElse sourceObject.GetType IsNot _sourceProperties.First.DeclaringType OrElse _targetProperties.Any = False OrElse TargetObject.GetType IsNot _targetProperties.First.DeclaringType Then
			_sourceProperties = GetMembers(sourceObject)
			_targetProperties = GetMembers(TargetObject)
		End If

	End Sub

	''' <summary>
	''' The target member must match both the attribute's targetClass type and sTargetFieldName
	''' exactly, case included. A new collection always replaces the target's existing one. With
	''' bSkipUnsuppliedValues set, an empty source list leaves the target untouched.
	''' </summary>
	Public Function MapMembers(sourceObject As Object, TargetObject As Object, sourceField As MemberInfo, typMapperAttribute As clsGenericMapperAttribute, Optional bSkipUnsuppliedValues As Boolean = False) As Boolean
		Dim bSuccess As Boolean = True

		Dim TargetValues As IList = TryCast(GetValue(sourceField, sourceObject), IList)
		If bSkipUnsuppliedValues AndAlso TargetValues.Count = 0 Then Return bSuccess

		Dim targetField = _targetProperties.Where(Function(x) GetUnderlyingType(x) Is typMapperAttribute.targetClass AndAlso x.Name = typMapperAttribute.sTargetFieldName).FirstOrDefault

		If IsNothing(targetField) = False Then
			If IsList(targetField) Then
				'if the target field is a list
				'put all of the items in the list into the targetfield list
				Dim sTargetClass As Type = GetUnderlyingType(targetField).GetGenericArguments(0)

				Dim targetValue As IList

				' For example, a target of type List(Of Foo) gets a new List(Of Foo), and each
				' source element is mapped into a new Foo built with its parameterless
				' constructor.
				targetValue = DirectCast(Activator.CreateInstance(GetType(List(Of )).MakeGenericType(sTargetClass)), IList)

				For i As Integer = 0 To TargetValues.Count - 1

					Dim objTargetClass As Object = Activator.CreateInstance(sTargetClass)
					bSuccess = Map(TargetValues(i), objTargetClass, bSkipUnsuppliedValues) AndAlso bSuccess
					targetValue.Add(objTargetClass)
				Next
				SetValue(targetField, TargetObject, targetValue)
			Else
				'not lists were provided
				'assign these values to a target field array
				Dim arrayType As Type = GetUnderlyingType(targetField).GetElementType()
				' Any non-list target is treated as an array; three source items produce an array
				' of length 3.
				Dim targetArray As Array = Array.CreateInstance(arrayType, TargetValues.Count)

				For i As Integer = 0 To TargetValues.Count - 1

					Dim objTargetClass As Object = Activator.CreateInstance(arrayType)
					bSuccess = Map(TargetValues(i), objTargetClass, bSkipUnsuppliedValues) AndAlso bSuccess
					targetArray(i) = objTargetClass
				Next
				SetValue(targetField, TargetObject, targetArray)
			End If
		End If

		Return bSuccess

	End Function

	''' <summary>
	''' A source value whose type has public members, meaning neither a System type nor an enum, is
	''' treated as a nested object and mapped recursively. Any other value, or a nested value that
	''' is Nothing, is assigned to a single target member.
	''' </summary>
	Public Function MapMember(sourceObject As Object, TargetObject As Object, sourceField As MemberInfo, typMapperAttribute As clsGenericMapperAttribute, Optional bSkipUnsuppliedValues As Boolean = False) As Boolean
		Dim bSuccess As Boolean = True

		' GetMembers returns an empty list for System types and enums, which sends strings,
		' numbers and dates to the scalar branch.
		Dim targetProperties As List(Of MemberInfo) = GetMembers(input:=GetUnderlyingType(sourceField))
		Dim sourceValue As Object = GetValue(sourceField, sourceObject)
		Dim targetFieldName As String = sourceField.Name

		If targetProperties.Any AndAlso IsNothing(GetValue(sourceField, sourceObject)) = False Then

			Dim targetClass As Object = Nothing
			' With bUseSpecificClass the nested object is mapped into the current value of the
			' chosen target member; if that value is Nothing, Map returns True and nothing is
			' written.
			If IsNothing(typMapperAttribute) = False AndAlso typMapperAttribute.bUseSpecificClass Then
				targetClass = _targetProperties.Where(Function(x) GetUnderlyingType(x) Is typMapperAttribute.targetClass AndAlso x.Name = typMapperAttribute.sTargetFieldName).FirstOrDefault
			End If

			' when there is another class to map to enter here, else use the brackets to check for a specific class
			If IsNothing(targetClass) = False Then
				'do the same for all properties of it
				bSuccess = Map(GetValue(sourceField, sourceObject), GetValue(targetClass, TargetObject), bSkipUnsuppliedValues)
			Else
				' Without a specific target, the nested object's members are flattened onto the
				' same target object and matched there by name.
				bSuccess = Map(GetValue(sourceField, sourceObject), TargetObject, bSkipUnsuppliedValues)
			End If

		Else
			'compare the  value provided with the attribute default. if it is the same then skip the field and continue
			If bSkipUnsuppliedValues AndAlso IsUnsuppliedValue(sourceValue) Then Return bSuccess

			' sTargetFieldName, when given, replaces the source member's name, and a lookup flag
			' swaps the raw value for an ID.
			If IsNothing(typMapperAttribute) = False AndAlso IsNothing(sourceValue) = False Then
				If String.IsNullOrEmpty(typMapperAttribute.sTargetFieldName) = False Then targetFieldName = typMapperAttribute.sTargetFieldName
				If typMapperAttribute.bGetTableID OrElse typMapperAttribute.bIsParam Then
					sourceValue = GetLookUpValue(typMapperAttribute, sourceValue, sourceField, sourceObject)
				End If
			End If

			'finally get the TargetField using the targetFieldName variable
			Dim targetField = _targetProperties.Where(Function(x) x.Name.ToLower = targetFieldName.ToLower).FirstOrDefault

			' Names are matched case-insensitively here, so source CustomerName fills target
			' customername; when no member matches, the value is dropped without any message.
			If IsNothing(targetField) = False Then
				If IsNothing(sourceValue) = False Then
					' ConvertType changes sourceValue in place; if no conversion applies and the
					' types still differ, SetValue swallows the failure and the target keeps its
					' old value.
					If GetUnderlyingType(targetField) IsNot sourceValue.GetType Then ConvertType(GetUnderlyingType(targetField), sourceValue)
				End If

				' Nothing is assigned as well, clearing the target, unless bSkipUnsuppliedValues
				' returned earlier.
				SetValue(targetField, TargetObject, sourceValue)
			End If
		End If

		Return bSuccess

	End Function

	''' <summary>
	''' Only Nothing, an empty string or a zero Decimal, Double, Single, Int32 or Int64 counts as
	''' unsupplied; False, dates and other integer widths always count as supplied.
	''' </summary>
	Private Function IsUnsuppliedValue(value As Object) As Boolean
		' If the value is null or not supplied, return true
		If IsNothing(value) Then
			Return True
		End If

		' Handle different value types
		If TypeOf value Is String Then
			Return String.IsNullOrEmpty(CStr(value))
		ElseIf TypeOf value Is Decimal Then
			Return CDec(value) = 0
		ElseIf TypeOf value Is Double Then
			Return CDbl(value) = 0
		ElseIf TypeOf value Is Single Then
			Return CSng(value) = 0
		ElseIf TypeOf value Is Int32 Then
			Return CInt(value) = 0
		ElseIf TypeOf value Is Int64 Then
			Return CLng(value) = 0
		End If

		' For other types or if the value is not null nor has a default value
		Return False
	End Function

	''' <summary>
	''' Receives a MemberInfo and is true only for an exact List(Of T), not for other generic
	''' collections.
	''' </summary>
	Private Function IsList(o As Object) As Boolean
		If o Is Nothing Then Return False
		Dim InputType = GetUnderlyingType(o)
		Return InputType.IsGenericType AndAlso InputType.GetGenericTypeDefinition() Is GetType(List(Of ))
	End Function

	''' <summary>
	''' The parameter lookup tries a code match first and falls back to a name match when it yields
	''' 0. If both flags are set, the table lookup runs afterwards and its result overwrites the
	''' parameter ID.
	''' </summary>
	Private Function GetLookUpValue(typMapperAttribute As clsGenericMapperAttribute, targetValue As Object, sourceField As MemberInfo, sourceObject As Object) As Object
		Dim objSourceValue As Object = Nothing
		If typMapperAttribute.bIsParam Then
			objSourceValue = Convert.ToInt64(_typConnection.prmParameters.GetParamID(typMapperAttribute.sParamName, SearchParam_Types.CodeEqual, targetValue.ToString, SearchParam_SortByTypes.None))
			If objSourceValue Is Nothing OrElse (objSourceValue = 0) Then
				objSourceValue = Convert.ToInt64(_typConnection.prmParameters.GetParamID(typMapperAttribute.sParamName, SearchParam_Types.NameEqual, targetValue.ToString, SearchParam_SortByTypes.None))
			End If
		End If

		If typMapperAttribute.bGetTableID Then
			objSourceValue = GetLookupID(typMapperAttribute, targetValue)
		End If

		'only add the exception if something was provided and no value was returned
		If String.IsNullOrEmpty(GetValue(sourceField, sourceObject).ToString) = False Then
			If IsNothing(objSourceValue) OrElse objSourceValue.ToString = "0" Then
				_sExceptions.Add($"{GetValue(sourceField, sourceObject)} is not a valid value for {sourceField.Name}")
			End If
		End If

		Return objSourceValue

	End Function

	''' <summary>
	''' When a member has no attribute, a new default instance stands in, so its flags keep their
	''' default values.
	''' </summary>
	Private Function GetMapperAttribute(sourceField As MemberInfo) As clsGenericMapperAttribute
		Dim mapperAttribute As Attribute = Attribute.GetCustomAttribute(sourceField, GetType(clsGenericMapperAttribute))
		If IsNothing(mapperAttribute) Then mapperAttribute = New clsGenericMapperAttribute()

		Return DirectCast(mapperAttribute, clsGenericMapperAttribute)
	End Function

	Private Function GetMembers(input As Object) As List(Of MemberInfo)

		' A Nothing input yields Nothing rather than an empty list.
		If IsNothing(input) Then Return Nothing
		Return GetMembers(input.GetType)

	End Function

	Private Function GetMembers(input As Type) As List(Of MemberInfo)

		Dim myMembers As New List(Of MemberInfo)

		' System types and enums yield an empty list. Otherwise public instance fields come first,
		' followed by properties that take no index parameters.
		If input.FullName.ToUpper.StartsWith("SYSTEM.") = False AndAlso input.IsEnum = False Then
			myMembers.AddRange(input.GetFields(BindingFlags.Instance Or BindingFlags.Public))
			myMembers.AddRange(input.GetProperties(BindingFlags.Instance Or BindingFlags.Public).Where(Function(p) p.GetIndexParameters().Length = 0))
		End If

		Return myMembers

	End Function

	''' <summary>
	''' Returns Nothing for member kinds other than fields and properties.
	''' </summary>
	Public Function GetUnderlyingType(member As MemberInfo) As Type
		Select Case member.MemberType
			Case MemberTypes.Field
				Return TryCast(member, FieldInfo).FieldType
			Case MemberTypes.Property
				Return TryCast(member, PropertyInfo).PropertyType
		End Select
	End Function

	''' <summary>
	''' Every exception is swallowed, so a read-only property or a mismatched type leaves the target
	''' unchanged without notice.
	''' </summary>
	Public Sub SetValue(member As MemberInfo, forObject As Object, value As Object)
		Try
			Select Case member.MemberType
				Case MemberTypes.Field
					CType(member, FieldInfo).SetValue(forObject, value)
				Case MemberTypes.Property
					CType(member, PropertyInfo).SetValue(forObject, value)
			End Select
		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Returns Nothing both on an exception and for other member kinds, so callers cannot tell
	''' these cases from a stored Nothing.
	''' </summary>
	Public Function GetValue(member As MemberInfo, forObject As Object) As Object
		Try
			Select Case member.MemberType
				Case MemberTypes.Field
					Return CType(member, FieldInfo).GetValue(forObject)
				Case MemberTypes.Property
					Return CType(member, PropertyInfo).GetValue(forObject)
			End Select
		Catch ex As Exception

		End Try
	End Function

	''' <summary>
	''' The table and column names come from the attribute as written; only the searched value
	''' passes through Str2SQL. The result is the first column of the first row, or Nothing when the
	''' dataset is not reported empty-False.
	''' </summary>
	Private Function GetLookupID(typMapperAttribute As clsGenericMapperAttribute, sSourceValue As String) As Object
		Dim LookupID As Object = Nothing
		Dim sSQL As String = $"SELECT TOP 1 {typMapperAttribute.sLookupReturnFieldName} FROM {typMapperAttribute.sLookupTableName} WHERE {typMapperAttribute.sLookupFieldName} = {_typConnection.dbcConnector.Str2SQL(sSourceValue)}"
		Dim SQLds As DataSet = _typConnection.dbcConnector.GetDataSet(sSQL)

		If _typConnection.dbcConnector.DatasetIsEmpty(SQLds) = TrueFalseErrorType.False Then LookupID = SQLds.Tables(0).Rows(0)(0)

		Return LookupID
	End Function

	''' <summary>
	''' The value is replaced ByRef, e.g. "42" becomes the Integer 42 for an Integer target. Types
	''' not listed, including enums, fall through the Select unchanged, and any failure goes to the
	''' error handler, leaving the value as it was before the failing step.
	''' </summary>
	Private Sub ConvertType(targetType As Type, ByRef objTargetValue As Object)
		Try
			' Convert the object value to the target type
			Select Case targetType
				Case GetType(Integer)
					objTargetValue = Convert.ToInt32(objTargetValue)
				Case GetType(String)
					objTargetValue = Convert.ToString(objTargetValue)
				Case GetType(Boolean)
					objTargetValue = Convert.ToBoolean(objTargetValue)
				Case GetType(Decimal)
					objTargetValue = Convert.ToDecimal(objTargetValue)
				Case GetType(Date)
					objTargetValue = Convert.ToDateTime(objTargetValue)
				Case GetType(Long)
					objTargetValue = Convert.ToInt64(objTargetValue)
				Case GetType(Double)
					objTargetValue = Convert.ToDouble(objTargetValue)
			End Select

			If targetType.BaseType Is GetType([Enum]) Then
				' YesNoType is set from the value's Boolean reading, so True or 1 gives Yes and 0
				' gives No; other enums are parsed from the value's text by member name or number.
				If targetType.Name = "YesNoType" Then
					If CBool(objTargetValue) Then
						objTargetValue = YesNoType.Yes
					Else
						objTargetValue = YesNoType.No
					End If
				Else
					objTargetValue = [Enum].Parse(targetType, objTargetValue)
				End If

			End If

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

End Class
