''' <summary>
''' Resolves dotted field-map paths such as "Opportunity.VendorList(2).Name" against an object graph
''' by reflection, either reading the final value or describing the final property's comparers and
''' options. A type-specific wrapper splits the map and checks its first segment. A recursive walk
''' then resolves one segment per call and hands the rest to the next ManagedObject it finds, lazily
''' loading empty properties through the data context that a ContextAccessFunctions attribute names.
''' Property lookups go through a PropertyManagerUtil that every instance of the same runtime type
''' shares, created once under a lock in the constructor. A separate walk lists the visible
''' field-map names from current property values.
''' </summary>
Public Class ManagedObject

    ''' <summary>
    ''' Cache keyed by the runtime type's full name; each entry is built once and then shared by
    ''' every instance of that type.
    ''' </summary>
    Public Shared PropertyManagers As New Dictionary(Of String, PropertyManagerUtil)
    ''' <summary>
    ''' Points at this type's cached entry in PropertyManagers, set in the constructor; every
    ''' property and attribute lookup below goes through it.
    ''' </summary>
    Public MyPropertyManager As PropertyManagerUtil
    ''' <summary>
    ''' Guards the check-then-add on PropertyManagers so two instances of a new type built at the
    ''' same moment cannot both reach Dictionary.Add for the same key, which would throw.
    ''' </summary>
    Private Shared _propertyManagersLock As New Object()
    ''' <summary>
    ''' Me.GetType is the most-derived type, so a ManagedOpportunity gets a manager describing
    ''' ManagedOpportunity's properties rather than ManagedObject's.
    ''' </summary>
    Sub New()
        SyncLock (_propertyManagersLock)
            If (Not PropertyManagers.ContainsKey(Me.GetType.ToString())) Then
                PropertyManagers.Add(Me.GetType.ToString, New PropertyManagerUtil(Me.GetType))
            End If
            MyPropertyManager = PropertyManagers.Item(Me.GetType.ToString)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Resolves the segment at fieldMapArray(currentIndex) on this object and recurses into the
    ''' resulting ManagedObject until the last segment, whose value is returned. Callers start at
    ''' index 1 because segment 0 is the type name, already checked by GetValueFromFieldMapForType.
    ''' </summary>
    Public Function GetValueFromFieldMapArray(fieldMapArray As String(),
                                       currentIndex As Integer,
                                       originalFieldMap As String,
                                       dataContext As IContext,
                                       Optional doComparerOverride As Boolean = False) As Object

        Dim arrayIndex As Integer = -1

        If (currentIndex >= fieldMapArray.Length) Then
            Throw New Exception("Error in getting field map - map array index out of bounds")
        End If
        Dim fieldName As String = fieldMapArray(currentIndex)
        ' A segment may carry a 1-based list index: for "VendorList(2)", lpIndex is 10 and
        ' Substring(11, 13 - 10 - 2) yields "2", so fieldName becomes "VendorList" and arrayIndex
        ' 2. The length arithmetic assumes ")" is the final character, and a "(" at position 0 is
        ' not treated as an index.
        Dim lpIndex As Integer = fieldName.IndexOf("(")
        If (lpIndex > 0) Then
            If (Not Integer.TryParse(fieldName.Substring(lpIndex + 1, fieldName.Length - lpIndex - 2), arrayIndex)) Then
                Throw New Exception(String.Format("Could not resove index for field map portion {0}", fieldName))
            End If
            fieldName = fieldName.Substring(0, lpIndex)
        End If
        ' Names are matched against PropertyDictionary keys, so an unknown segment fails here with
        ' the whole map in the message.
        If (Not MyPropertyManager.PropertyDictionary.ContainsKey(fieldName)) Then
            Throw New Exception(String.Format("Error in field map {0} - field {1} does not exist", originalFieldMap, fieldName))
        End If
        Dim myPi As Reflection.PropertyInfo = MyPropertyManager.PropertyDictionary(fieldName)
        Dim returnValue As Object = myPi.GetValue(Me)
        ' Check for context needed
        If (returnValue Is Nothing) Then
            ' Lazy loading runs only when the property currently holds Nothing and carries
            ' ContextAccessFunctions; a non-Nothing value, even an empty list, is used as it is.
            Dim cfCall As ContextAccessFunctions = MyPropertyManager.GetCustomAttribute(Of ContextAccessFunctions)(myPi)
            If (cfCall IsNot Nothing) Then
                If (cfCall.ContextFunctionCall <> "") Then
                    ' A data context is required only once a load is actually needed, so maps
                    ' whose values are already set work without one.
                    If (dataContext Is Nothing) Then
                        Throw New Exception(String.Format("Field map {0} - field {1} needs a data context to load", originalFieldMap, fieldName))
                    End If
                    ' Two reflection hops: the parameterless method named Context on the data
                    ' context yields an object, and on that object the method named
                    ' ContextFunctionCall is invoked with no argument, this object's MspObjectId,
                    ' or this object itself, according to MyContextCallData.
                    Dim contextMethod As Reflection.MethodInfo = dataContext.GetType.GetMethod(cfCall.Context)
                    Dim contextCall As Object = contextMethod.Invoke(dataContext, Nothing)
                    Dim functionMethod As Reflection.MethodInfo = contextCall.GetType.GetMethod(cfCall.ContextFunctionCall)
                    ' If MyContextCallData matches none of the three cases, returnValue stays
                    ' Nothing.
                    Select Case cfCall.MyContextCallData
                        Case ContextAccessFunctions.ContextCallData.NoneNeeded
                            returnValue = functionMethod.Invoke(contextCall, Nothing)
                        Case ContextAccessFunctions.ContextCallData.ManagedObjectId
                            returnValue = functionMethod.Invoke(contextCall, New Object() {CType(Me, IManagedObject).MspObjectId})
                        Case ContextAccessFunctions.ContextCallData.ManagedObjectInstance
                            returnValue = functionMethod.Invoke(contextCall, New Object() {Me})
                    End Select
                End If
                ' The result is written back, to the property named SetPropertyName or else to the
                ' property just read, so later walks find it without another context call. When
                ' ContextFunctionCall is empty, Nothing is written.
                Dim setPi As Reflection.PropertyInfo
                If (cfCall.SetPropertyName.Length > 0) Then
                    setPi = MyPropertyManager.PropertyDictionary(cfCall.SetPropertyName)
                Else
                    setPi = myPi
                End If
                setPi.SetValue(Me, returnValue, Nothing)
                ' The value is read again through myPi instead of reusing the loaded result, so
                ' when SetPropertyName names another property the returned value is whatever the
                ' read property yields after that write.
                returnValue = myPi.GetValue(Me)
            End If
        End If

        If (currentIndex = fieldMapArray.Length - 1) Then
            ' A trailing index such as a final "VendorList(2)" is rejected, so the last segment
            ' always returns the whole property value.
            If (arrayIndex > 0) Then
                Throw New Exception(String.Format("Field map {0} can't end with an index", originalFieldMap))
            End If
            ' With doComparerOverride set, a ComparerConversionAttribute on the final property
            ' replaces the value with the ToString of the parameterless method it names on this
            ' object; the property's own value is then discarded.
            If (doComparerOverride = True) Then
                Dim compOverride As ComparerConversionAttribute
                compOverride = MyPropertyManager.GetCustomAttribute(Of ComparerConversionAttribute)(myPi)
                If (compOverride IsNot Nothing) Then
                    returnValue = Me.GetType.GetMethod(compOverride.FunctionCall).Invoke(Me, Nothing).ToString
                End If
            End If
            Return returnValue
        Else
            ' Intermediate indexes are 1-based: index 2 on a three-element list passes the Count
            ' check (2 <= 3) and returns Item(1).
            If (arrayIndex <> -1) Then
                If (Not TypeOf returnValue Is IList) Then
                    Throw New Exception(String.Format("Field map {0} tried assigned an index to a non-indexable field", originalFieldMap))
                End If
                Dim retList As IList = returnValue
                If (arrayIndex > retList.Count) Then
                    Throw New Exception(String.Format("Field map {0} attempted index {1} on list that has {2} elements", originalFieldMap, arrayIndex, retList.Count))
                End If
                returnValue = retList.Item(arrayIndex - 1)
            End If
            ' Only a ManagedObject can continue the walk, since the next segment is resolved by
            ' that object's own property manager; a Nothing value also ends up here.
            If (Not TypeOf returnValue Is ManagedObject) Then
                Throw New Exception(String.Format("Field map {0} is not mappable", originalFieldMap))
            End If
            Return CType(returnValue, ManagedObject).GetValueFromFieldMapArray(fieldMapArray,
                                        currentIndex + 1,
                                        originalFieldMap,
                                        dataContext,
                                        doComparerOverride)
        End If
    End Function

    ''' <summary>
    ''' Builds comparer and option metadata for the final property of a map. A
    ''' EvvaLinComparerAttribute sets the comparers exactly. Without it, Boolean properties get
    ''' only Equals and NotEquals, and every other type gets each comparer that IsBasicComparer
    ''' accepts.
    ''' </summary>
    Private Function GetFieldMapInformationFromProperty(pi As Reflection.PropertyInfo, dataContext As IContext, originalObject As IManagedObject) As IFieldMapInformation
        Dim ret As New FieldMapInformation
        Dim comparerAttribute As EvvaLinComparerAttribute = Nothing
        Dim optionsAttribute As AvailableOptionsAttribute = Nothing
        comparerAttribute = MyPropertyManager.GetCustomAttribute(Of EvvaLinComparerAttribute)(pi)
        optionsAttribute = MyPropertyManager.GetCustomAttribute(Of AvailableOptionsAttribute)(pi)

        ' Conform
        If (comparerAttribute IsNot Nothing) Then
            For Each comp As EvvaLinComparer.Comparers In comparerAttribute.ComparerArray
                ret.ApproriateComparerList.Add(comp)
            Next
        Else
            If (pi.PropertyType Is GetType(Boolean)) Then
                ret.ApproriateComparerList.Add(EvvaLinComparer.Comparers.Equals)
                ret.ApproriateComparerList.Add(EvvaLinComparer.Comparers.NotEquals)
            Else
                For Each comp As EvvaLinComparer.Comparers In [Enum].GetValues(GetType(EvvaLinComparer.Comparers))
                    If (EvvaLinComparer.IsBasicComparer(comp) = True) Then
                        ret.ApproriateComparerList.Add(comp)
                    End If
                Next
            End If
        End If

        ' Populate list
        If (optionsAttribute IsNot Nothing) Then
            Select Case optionsAttribute.MyOptionType
                ' Both fixed-list kinds copy the attribute's options unchanged.
                Case AvailableOptionsAttribute.OptionType.SimpleList, AvailableOptionsAttribute.OptionType.KeyList
                    For Each op In optionsAttribute.AvailableOptions
                        ret.AvaialbleOptions.Add(op)
                    Next
                ' The options come from the data context: its parameterless method named
                ' ContextRepository gives a repository, whose parameterless FunctionCall method
                ' must return List(Of KeyValuePair(Of String, String)). With no data context, no
                ' options are added.
                Case AvailableOptionsAttribute.OptionType.ContextCall
                    If (dataContext IsNot Nothing) Then
                        Dim contextMethod As Reflection.MethodInfo = dataContext.GetType.GetMethod(optionsAttribute.ContextRepository)
                        Dim repository As Object = contextMethod.Invoke(dataContext, Nothing)
                        Dim foundOptions As List(Of KeyValuePair(Of String, String)) =
                            repository.GetType.GetMethod(optionsAttribute.FunctionCall).Invoke(repository, Nothing)
                        For Each op In foundOptions
                            ret.AvaialbleOptions.Add(op)
                        Next
                    End If
            End Select
            ' SetLimitedToList is called only when at least one option was gathered, so an empty
            ' ContextCall result or a missing context leaves it uncalled.
            If (ret.AvaialbleOptions.Count > 0) Then
                ret.SetLimitedToList(optionsAttribute.LimitToList)
            End If
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Mirrors the value walk segment by segment, but the last segment is described from its
    ''' PropertyInfo without reading its value, so metadata is available even while that property is
    ''' empty.
    ''' </summary>
    Public Function GetFieldMapInformationForObject(fieldMapArray As String(),
                            currentIndex As Integer,
                            originalFieldMap As String,
                            dataContext As IContext,
                            originalObject As IManagedObject) As IFieldMapInformation
        Dim arrayIndex As Integer = -1

        If (currentIndex >= fieldMapArray.Length) Then
            Throw New Exception("Error in getting field map - map array index out of bounds")
        End If
        Dim fieldName As String = fieldMapArray(currentIndex)
        Dim lpIndex As Integer = fieldName.IndexOf("(")
        If (lpIndex > 0) Then
            If (Not Integer.TryParse(fieldName.Substring(lpIndex + 1, fieldName.Length - lpIndex - 2), arrayIndex)) Then
                Throw New Exception(String.Format("Could not resove index for field map portion {0}", fieldName))
            End If
            fieldName = fieldName.Substring(0, lpIndex)
        End If
        If (Not MyPropertyManager.PropertyDictionary.ContainsKey(fieldName)) Then
            Throw New Exception(String.Format("Error in field map {0} - field {1} does not exist", originalFieldMap, fieldName))
        End If
        Dim myPi As Reflection.PropertyInfo = MyPropertyManager.PropertyDictionary(fieldName)
        ' Handle last index
        If (currentIndex = fieldMapArray.Length - 1) Then
            If (arrayIndex > 0) Then
                Throw New Exception(String.Format("Field map {0} can't end with an index", originalFieldMap))
            End If
            Return GetFieldMapInformationFromProperty(myPi, dataContext, originalObject)
        Else
            ' Intermediate segments still need real values, because the property manager for the
            ' next segment comes from the object found here.
            Dim returnValue As Object = myPi.GetValue(Me)
            ' Intermediate lazy loading here passes the argument that MyContextCallData names, as
            ' the value walk does, and the loaded value is not stored back on this object.
            If (returnValue Is Nothing) Then
                Dim cfCall As ContextAccessFunctions = MyPropertyManager.GetCustomAttribute(Of ContextAccessFunctions)(myPi)
                If (cfCall IsNot Nothing) Then
                    If (cfCall.ContextFunctionCall <> "") Then
                        Dim contextMethod As Reflection.MethodInfo = dataContext.GetType.GetMethod(cfCall.Context)
                        Dim contextCall As Object = contextMethod.Invoke(dataContext, Nothing)
                        Dim functionMethod As Reflection.MethodInfo = contextCall.GetType.GetMethod(cfCall.ContextFunctionCall)
                        Select Case cfCall.MyContextCallData
                            Case ContextAccessFunctions.ContextCallData.NoneNeeded
                                returnValue = functionMethod.Invoke(contextCall, Nothing)
                            Case ContextAccessFunctions.ContextCallData.ManagedObjectId
                                returnValue = functionMethod.Invoke(contextCall, New Object() {CType(Me, IManagedObject).MspObjectId})
                            Case ContextAccessFunctions.ContextCallData.ManagedObjectInstance
                                returnValue = functionMethod.Invoke(contextCall, New Object() {Me})
                        End Select
                    End If
                End If
            End If
            ' Uses the same 1-based indexing and Count check as the value walk.
            If (arrayIndex <> -1) Then
                If (Not TypeOf returnValue Is IList) Then
                    Throw New Exception(String.Format("Field map {0} tried assigned an index to a non-indexable field", originalFieldMap))
                End If
                Dim retList As IList = returnValue
                If (arrayIndex > retList.Count) Then
                    Throw New Exception(String.Format("Field map {0} attempted index {1} on list that has {2} elements", originalFieldMap, arrayIndex, retList.Count))
                End If
                returnValue = retList.Item(arrayIndex - 1)
            End If

            If (Not TypeOf returnValue Is ManagedObject) Then
                Throw New Exception(String.Format("Field map {0} is not mappable", originalFieldMap))
            End If
            Return CType(returnValue, ManagedObject).GetFieldMapInformationForObject(fieldMapArray,
                                                        currentIndex + 1,
                                                        originalFieldMap,
                                                        dataContext,
                                                        originalObject)
        End If
    End Function

    ''' <summary>
    ''' Entry point for the type wrappers: "Opportunity.OpportunityName" splits into {"Opportunity",
    ''' "OpportunityName"}, the first segment must equal typeName exactly, and the walk starts at
    ''' index 1. A map with no "." matches as a single segment and then throws the out-of-bounds
    ''' error.
    ''' </summary>
    Protected Function GetValueFromFieldMapForType(fieldMap As String,
                                                    typeName As String,
                                                    Optional context As IContext = Nothing,
                                                    Optional doComparerOverride As Boolean = False) As Object
        Dim mapArray As String() = fieldMap.Split(".")
        If (mapArray(0) <> typeName) Then
            Throw New Exception(String.Format("Field Map '{0}' is not of the right type - expected {1}", fieldMap, typeName))
        End If
        Return GetValueFromFieldMapArray(mapArray,
                                         1,
                                         fieldMap,
                                         context,
                                         doComparerOverride)
    End Function

    ''' <summary>
    ''' Emits "typeName.Property" for each property not marked Invisible. A property whose type
    ''' implements IManagedObject is expanded into its current value's own names under the extended
    ''' prefix, and contributes nothing while that value is Nothing. List properties are not
    ''' IManagedObject, so they appear as single names such as "Opportunity.VendorList". Results
    ''' therefore depend on the instance's current values.
    ''' </summary>
    Protected Function GetStaticFieldMapNamesForType(typeName As String) As List(Of String)
        Dim ret As New List(Of String)

        For Each propertyName In MyPropertyManager.PropertyDictionary.Keys
            Dim usage As UsageInformationAttribute = MyPropertyManager.GetCustomAttribute(Of UsageInformationAttribute)(MyPropertyManager.PropertyDictionary(propertyName))
            If (usage Is Nothing OrElse usage.MyUsage <> UsageInformationAttribute.Usage.Invisible) Then
                If (GetType(IManagedObject).IsAssignableFrom(MyPropertyManager.PropertyDictionary(propertyName).PropertyType)) Then
                    Dim baseFm As String = String.Format("{0}.{1}", typeName, propertyName)
                    Dim managed As ManagedObject = MyPropertyManager.PropertyDictionary(propertyName).GetValue(Me)
                    If (managed IsNot Nothing) Then
                        ret.AddRange(managed.GetStaticFieldMapNamesForType(baseFm))
                    End If
                Else
                    ret.Add(String.Format("{0}.{1}", typeName, propertyName))
                End If
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Applies the same root-segment check as GetValueFromFieldMapForType, then starts the metadata
    ''' walk; originalObject is passed down unchanged.
    ''' </summary>
    Protected Function GetFieldMapInformationForType(fieldMap As String,
                                                     dataContext As IContext,
                                                     typeName As String,
                                                     originalObject As IManagedObject) As IFieldMapInformation
        Dim mapArray As String() = fieldMap.Split(".")
        If (mapArray(0) <> typeName) Then
            Throw New Exception(String.Format("Field Map '{0}' is not of the right type - expected {1}", fieldMap, typeName))
        End If
        Return GetFieldMapInformationForObject(mapArray,
                                               1,
                                               fieldMap,
                                               dataContext,
                                               originalObject)
    End Function
End Class
