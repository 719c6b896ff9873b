' Polls a UPS over SNMP for identity and battery readings, stores each poll as one record, and
' publishes the latest record as named object-model values. GetPeriodicCollectionInstructions asks
' for thirteen scalar OIDs, each with the ".0" instance suffix added.
' ConvertCollectedDataToRecords looks the answers up under those same suffixed OIDs and writes
' them into a single record under the description constants, using a default when an answer is
' missing. GetCustomVirtualValues declares the same description names as the stored columns, and
' UpdateMetricObjectModelValues reads them back. The description constants therefore link the
' schema, the stored records and the published values, and must stay identical across all three
' places.
Imports EvvaLin.Interfaces.Classes.Metrics

Imports EvvaLin.Interfaces.Consumers.Metrics
Imports EvvaLin.Interfaces.Consumers.Metrics.Data

Namespace Common.Metrics.Templates.StandardSNMP

    ''' <summary>
    ''' Implements IMetricTemplate for one target per device: the instructions are scalar gets only,
    ''' no enumeration steps are supplied, and every record uses the same key.
    ''' </summary>
    Public Class StandardUpsInformationTemplate
        Implements IMetricTemplate

        ''' <summary>
        ''' Each value comes as an OID and description pair. The OID names what to fetch; the
        ''' description becomes the column name in the record and the schema. OIDs ending .1.1.x
        ''' form the identity group and .1.2.x the battery group.
        ''' </summary>
        Private Const UPS_IDENT_MANUFACTURER_OID As String = ".1.3.6.1.2.1.33.1.1.1"
        ''' <summary>
        ''' This is both the stored column name and the schema's value name, so renaming it changes
        ''' the column the data store sees.
        ''' </summary>
        Private Const UPS_IDENT_MANUFACTURER_DESC2 As String = "Manufacturer"
        Private Const UPS_IDENT_MODEL_OID As String = ".1.3.6.1.2.1.33.1.1.2"
        Private Const UPS_IDENT_MODEL_DESC As String = "Model"
        Private Const UPS_IDENT_UPSSOFTWAREVERSION_OID As String = ".1.3.6.1.2.1.33.1.1.3"
        Private Const UPS_IDENT_UPSSOFTWAREVERSION_DESC As String = "UPSSoftwareVersion"
        Private Const UPS_IDENT_AGENTSOFTWAREVERSION_OID As String = ".1.3.6.1.2.1.33.1.1.4"
        Private Const UPS_IDENT_AGENTSOFTWAREVERSION_DESC As String = "AgentSoftwareVersion"
        Private Const UPS_IDENT_NAME_OID As String = ".1.3.6.1.2.1.33.1.1.5"
        Private Const UPS_IDENT_NAME_DESC As String = "Name"
        Private Const UPS_IDENT_ATTACHEDDEVICES_OID As String = ".1.3.6.1.2.1.33.1.1.6"
        Private Const UPS_IDENT_ATTACHEDDEVICES_DESC As String = "AttachedDevices"
        ''' <summary>
        ''' The battery status arrives as an integer code that _upsBattery_BatteryStatusMapping
        ''' turns into text when values are published.
        ''' </summary>
        Private Const UPS_BATTERY_BATTERYSTATUS_OID As String = ".1.3.6.1.2.1.33.1.2.1"
        Private Const UPS_BATTERY_BATTERYSTATUS_DESC As String = "Batteried Status"
        Private Const UPS_BATTERY_SECONDSONBATTERY_OID As String = ".1.3.6.1.2.1.33.1.2.2"
        Private Const UPS_BATTERY_SECONDSONBATTERY_DESC As String = "Seconds On Battery"
        Private Const UPS_BATTERY_ESTIMATEDMINUTESREMAINING_OID As String = ".1.3.6.1.2.1.33.1.2.3"
        Private Const UPS_BATTERY_ESTIMATEDMINUTESREMAINING_DESC As String = "Estimated Minutes Remaining"
        Private Const UPS_BATTERY_ESTIMATEDCHARGEREMAINING_OID As String = ".1.3.6.1.2.1.33.1.2.4"
        Private Const UPS_BATTERY_ESTIMATEDCHARGEREMAINING_DESC As String = "Estimated Charge Remaining"
        Private Const UPS_BATTERY_BATTERYVOLTAGE_OID As String = ".1.3.6.1.2.1.33.1.2.5"
        Private Const UPS_BATTERY_BATTERYVOLTAGE_DESC As String = "Battery Voltage"
        Private Const UPS_BATTERY_BATTERYCURRENT_OID As String = ".1.3.6.1.2.1.33.1.2.6"
        Private Const UPS_BATTERY_BATTERYCURRENT_DESC As String = "Battery Current"
        Private Const UPS_BATTERY_BATTERYTEMPERATURE_OID As String = ".1.3.6.1.2.1.33.1.2.7"
        Private Const UPS_BATTERY_BATTERYTEMPERATURE_DESC As String = "Battery Temperature"

        ''' <summary>
        ''' Shared by all instances and returned unchanged by TemplateGuid, so every instance of
        ''' this template reports the same identity.
        ''' </summary>
        Protected Shared _templateGuid As Guid = New Guid("7E1E1962-725F-4C9E-B7E2-D726A3F85594")

        ''' <summary>
        ''' Maps the status codes 1 to 4 to names for publishing. A code outside this range has no
        ''' member, so ToString gives back its digits, for example 7 becomes "7".
        ''' </summary>
        Private Enum _upsBattery_BatteryStatusMapping
            Unknown = 1
            Normal = 2
            Low = 3
            Depleted = 4
        End Enum

        Public ReadOnly Property TemplateGuid As Guid Implements IMetricTemplate.TemplateGuid
            Get
                Return _templateGuid
            End Get
        End Property

        Public ReadOnly Property TemplateFullName As String Implements IMetricTemplate.TemplateFullName
            Get
                Return "Standards-Based UPS Metric Template"
            End Get
        End Property

        Public ReadOnly Property TemplateDescription As String Implements IMetricTemplate.TemplateDescription
            Get
                Return "Retrieves information for an Uninterruptable Power Supply device as described by the UPS Management Information Base (RFC 1628)."
            End Get
        End Property

        ''' <summary>
        ''' Also used as the prefix of every object-model key built in
        ''' UpdateMetricObjectModelValues, for example "UPSInformation.Manufacturer". Changing it
        ''' renames all published keys.
        ''' </summary>
        Public ReadOnly Property ShortName As String Implements IMetricTemplate.TemplateShortName
            Get
                Return "UPSInformation"
            End Get
        End Property

        ''' <summary>
        ''' Overall targeting fits the single record with key "0" that ConvertCollectedDataToRecords
        ''' produces for each poll.
        ''' </summary>
        Public ReadOnly Property TargetType As IMetricTemplate.TemplateTargetTypes Implements IMetricTemplate.TargetType
            Get
                Return IMetricTemplate.TemplateTargetTypes.Overall
            End Get
        End Property

        Public ReadOnly Property IsKeyAutoGenerated As Boolean Implements IMetricTemplate.IsKeyAutoGenerated
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property HasHistoricalData As Boolean Implements IMetricTemplate.HasHistoricalData
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property AppliesToType As Integer Implements IMetricTemplate.AppliesToType
            Get
                Return ManagedConstants.ManagedTypeNetworkDevice
            End Get
        End Property

        Public ReadOnly Property CustomFields As String Implements IMetricTemplate.CustomFields
            Get
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Has the same text as ShortName, but it is a separate property, so changing one does not
        ''' change the other.
        ''' </summary>
        Public ReadOnly Property StorageTableName As String Implements IMetricTemplate.StorageTableName
            Get
                Return "UPSInformation"
            End Get
        End Property

        ''' <summary>
        ''' Built on the first call to GetCustomVirtualValues and kept for the life of the instance.
        ''' </summary>
        Private _virtualValues As List(Of IMetricVirtualValue)

        ''' <summary>
        ''' Declares one stored value for each of the thirteen description constants. Names must
        ''' match the keys that AddValueIfExists writes, or the records will not line up with the
        ''' schema.
        ''' </summary>
        Public Function GetCustomVirtualValues() As List(Of IMetricVirtualValue) Implements IMetricTemplate.GetCustomVirtualValues
            ' Later calls return the list built here as the same instance, so a caller that
            ' changes it changes what every later caller sees.
            If _virtualValues Is Nothing Then
                ' Text values have explicit sizes: 32 for the manufacturer and 64 for the rest.
                ' Numeric values set no size. Manufacturer and model use condense method None, the
                ' other text values and the status use Latest, and the measurements use Average.
                _virtualValues = New List(Of IMetricVirtualValue) From {
                    New MetricVirtualValue With {
                        .ValueName = UPS_IDENT_MANUFACTURER_DESC2,
                        .ValueType = IMetricVirtualValue.ValueTypes.String,
                        .ValueSize = 32,
                        .ValueDescription = UPS_IDENT_MANUFACTURER_DESC2,
                        .CondenseMethod = IMetricVirtualValue.CondenseMethods.None
                    },
                    New MetricVirtualValue With {
                        .ValueName = UPS_IDENT_MODEL_DESC,
                        .ValueType = IMetricVirtualValue.ValueTypes.String,
                        .ValueSize = 64,
                        .ValueDescription = UPS_IDENT_MODEL_DESC,
                        .CondenseMethod = IMetricVirtualValue.CondenseMethods.None
                    },
                    New MetricVirtualValue With {
                        .ValueName = UPS_IDENT_UPSSOFTWAREVERSION_DESC,
                        .ValueType = IMetricVirtualValue.ValueTypes.String,
                        .ValueSize = 64,
                        .ValueDescription = UPS_IDENT_UPSSOFTWAREVERSION_DESC,
                        .CondenseMethod = IMetricVirtualValue.CondenseMethods.Latest
                    },
                    New MetricVirtualValue With {
                        .ValueName = UPS_IDENT_AGENTSOFTWAREVERSION_DESC,
                        .ValueType = IMetricVirtualValue.ValueTypes.String,
                        .ValueSize = 64,
                        .ValueDescription = UPS_IDENT_AGENTSOFTWAREVERSION_DESC,
                        .CondenseMethod = IMetricVirtualValue.CondenseMethods.Latest
                    },
                    New MetricVirtualValue With {
                        .ValueName = UPS_IDENT_NAME_DESC,
                        .ValueType = IMetricVirtualValue.ValueTypes.String,
                        .ValueSize = 64,
                        .ValueDescription = UPS_IDENT_NAME_DESC,
                        .CondenseMethod = IMetricVirtualValue.CondenseMethods.Latest
                    },
                    New MetricVirtualValue With {
                        .ValueName = UPS_IDENT_ATTACHEDDEVICES_DESC,
                        .ValueType = IMetricVirtualValue.ValueTypes.String,
                        .ValueSize = 64,
                        .ValueDescription = UPS_IDENT_ATTACHEDDEVICES_DESC,
                        .CondenseMethod = IMetricVirtualValue.CondenseMethods.Latest
                    },
                    New MetricVirtualValue With {
                         .ValueName = UPS_BATTERY_BATTERYSTATUS_DESC,
                         .ValueType = IMetricVirtualValue.ValueTypes.Integer,
                         .ValueDescription = UPS_BATTERY_BATTERYSTATUS_DESC,
                         .CondenseMethod = IMetricVirtualValue.CondenseMethods.Latest
                    },
                    New MetricVirtualValue With {
                         .ValueName = UPS_BATTERY_SECONDSONBATTERY_DESC,
                         .ValueType = IMetricVirtualValue.ValueTypes.Decimal,
                         .ValueDescription = UPS_BATTERY_SECONDSONBATTERY_DESC,
                         .CondenseMethod = IMetricVirtualValue.CondenseMethods.Average
                    },
                    New MetricVirtualValue With {
                         .ValueName = UPS_BATTERY_ESTIMATEDMINUTESREMAINING_DESC,
                         .ValueType = IMetricVirtualValue.ValueTypes.Decimal,
                         .ValueDescription = UPS_BATTERY_ESTIMATEDMINUTESREMAINING_DESC,
                         .CondenseMethod = IMetricVirtualValue.CondenseMethods.Average
                    },
                    New MetricVirtualValue With {
                         .ValueName = UPS_BATTERY_ESTIMATEDCHARGEREMAINING_DESC,
                         .ValueType = IMetricVirtualValue.ValueTypes.Integer,
                         .ValueDescription = UPS_BATTERY_ESTIMATEDCHARGEREMAINING_DESC,
                         .CondenseMethod = IMetricVirtualValue.CondenseMethods.Average
                    },
                    New MetricVirtualValue With {
                         .ValueName = UPS_BATTERY_BATTERYVOLTAGE_DESC,
                         .ValueType = IMetricVirtualValue.ValueTypes.Decimal,
                         .ValueDescription = UPS_BATTERY_BATTERYVOLTAGE_DESC,
                         .CondenseMethod = IMetricVirtualValue.CondenseMethods.Average
                    },
                    New MetricVirtualValue With {
                         .ValueName = UPS_BATTERY_BATTERYCURRENT_DESC,
                         .ValueType = IMetricVirtualValue.ValueTypes.Decimal,
                         .ValueDescription = UPS_BATTERY_BATTERYCURRENT_DESC,
                         .CondenseMethod = IMetricVirtualValue.CondenseMethods.Average
                    },
                    New MetricVirtualValue With {
                         .ValueName = UPS_BATTERY_BATTERYTEMPERATURE_DESC,
                         .ValueType = IMetricVirtualValue.ValueTypes.Integer,
                         .ValueDescription = UPS_BATTERY_BATTERYTEMPERATURE_DESC,
                         .CondenseMethod = IMetricVirtualValue.CondenseMethods.Average
                    }
                }
            End If

            ' Always returns the cached list, never Nothing.
            Return _virtualValues
        End Function

        ''' <summary>
        ''' Publishes the most recent stored record as typed object-model values, one per column.
        ''' Status, voltage and current are converted on the way, and the other values pass through
        ''' as stored.
        ''' </summary>
        Public Sub UpdateMetricObjectModelValues(targetKey As String, configurationInformation As String, dataStore As IMetricDataStore) Implements IMetricTemplate.UpdateMetricObjectModelValues
            ' Asks the store for recent records for this target, with 1 as the count argument.
            Dim vr = dataStore.GetRecentRecords(targetKey, 1)
            ' Anything other than exactly one record, including Nothing or an empty result, means
            ' nothing is published and the existing object-model values are left as they are.
            If vr Is Nothing OrElse vr.Count <> 1 Then Return

            ' The count check above guarantees that this element exists.
            Dim recentrecord = vr.FirstOrDefault()

            ' Every key is ShortName plus a dot plus a fixed suffix. Some suffixes differ from the
            ' column names: the UPSSoftwareVersion column becomes ".SoftwareVersion", and
            ' "Batteried Status" becomes ".BatteryStatus".
            dataStore.UpdateObjectModelValue(New MetricObjectModelValue With {
                                             .ObjectModelKey = String.Format("{0}.Manufacturer", ShortName),
                                             .ValueType = IMetricObjectModelValue.ValueTypes.String,
                                             .Value = recentrecord.DataValues(UPS_IDENT_MANUFACTURER_DESC2)
                                             })
            dataStore.UpdateObjectModelValue(New MetricObjectModelValue With {
                                             .ObjectModelKey = String.Format("{0}.Model", ShortName),
                                             .ValueType = IMetricObjectModelValue.ValueTypes.String,
                                             .Value = recentrecord.DataValues(UPS_IDENT_MODEL_DESC)
                                             })
            dataStore.UpdateObjectModelValue(New MetricObjectModelValue With {
                                             .ObjectModelKey = String.Format("{0}.SoftwareVersion", ShortName),
                                             .ValueType = IMetricObjectModelValue.ValueTypes.String,
                                             .Value = recentrecord.DataValues(UPS_IDENT_UPSSOFTWAREVERSION_DESC)
                                             })
            dataStore.UpdateObjectModelValue(New MetricObjectModelValue With {
                                             .ObjectModelKey = String.Format("{0}.AgentSoftwareVersion", ShortName),
                                             .ValueType = IMetricObjectModelValue.ValueTypes.String,
                                             .Value = recentrecord.DataValues(UPS_IDENT_AGENTSOFTWAREVERSION_DESC)
                                             })
            dataStore.UpdateObjectModelValue(New MetricObjectModelValue With {
                                             .ObjectModelKey = String.Format("{0}.Name", ShortName),
                                             .ValueType = IMetricObjectModelValue.ValueTypes.String,
                                             .Value = recentrecord.DataValues(UPS_IDENT_NAME_DESC)
                                             })
            dataStore.UpdateObjectModelValue(New MetricObjectModelValue With {
                                             .ObjectModelKey = String.Format("{0}.AttachedDevices", ShortName),
                                             .ValueType = IMetricObjectModelValue.ValueTypes.String,
                                             .Value = recentrecord.DataValues(UPS_IDENT_ATTACHEDDEVICES_DESC)
                                             })
            ' Converts the stored code to an enum name. For example, a stored 3 becomes "Low".
            ' When the reading was missing, the record holds the Unknown default, which is
            ' published as "Unknown". The stored value must convert with CInt, because a
            ' non-numeric value throws.
            dataStore.UpdateObjectModelValue(New MetricObjectModelValue With {
                                             .ObjectModelKey = String.Format("{0}.BatteryStatus", ShortName),
                                             .ValueType = IMetricObjectModelValue.ValueTypes.String,
                                             .Value = CType(CInt(recentrecord.DataValues(UPS_BATTERY_BATTERYSTATUS_DESC)), _upsBattery_BatteryStatusMapping).ToString()
                                             })
            ' The raw count is passed through, and the value type Seconds tells the object model
            ' what unit it is in.
            dataStore.UpdateObjectModelValue(New MetricObjectModelValue With {
                                             .ObjectModelKey = String.Format("{0}.SecondsOnBattery", ShortName),
                                             .ValueType = IMetricObjectModelValue.ValueTypes.Seconds,
                                             .Value = recentrecord.DataValues(UPS_BATTERY_SECONDSONBATTERY_DESC)
                                             })
            dataStore.UpdateObjectModelValue(New MetricObjectModelValue With {
                                             .ObjectModelKey = String.Format("{0}.EstimatedMinutesRemaining", ShortName),
                                             .ValueType = IMetricObjectModelValue.ValueTypes.Minutes,
                                             .Value = recentrecord.DataValues(UPS_BATTERY_ESTIMATEDMINUTESREMAINING_DESC)
                                             })
            ' Published as an integer with no scaling, exactly as stored.
            dataStore.UpdateObjectModelValue(New MetricObjectModelValue With {
                                             .ObjectModelKey = String.Format("{0}.EstimatedChargeRemaining", ShortName),
                                             .ValueType = IMetricObjectModelValue.ValueTypes.Integer,
                                             .Value = recentrecord.DataValues(UPS_BATTERY_ESTIMATEDCHARGEREMAINING_DESC)
                                             })

            ' Starts at zero so that a value that cannot be parsed is published as 0.0.
            Dim intVoltage = 0
            ' The parse result is ignored. When parsing fails, TryParse leaves intVoltage at 0,
            ' and a text value with a fractional part such as "54.6" fails too, because only whole
            ' numbers parse.
            Integer.TryParse(recentrecord.DataValues(UPS_BATTERY_BATTERYVOLTAGE_DESC).ToString(), intVoltage)

            ' Scales the raw integer by one tenth. For example, a stored 546 is published as 54.6.
            ' Multiplying by 0.1 gives a Double.
            dataStore.UpdateObjectModelValue(New MetricObjectModelValue With {
                                             .ObjectModelKey = String.Format("{0}.Voltage", ShortName),
                                             .ValueType = IMetricObjectModelValue.ValueTypes.Decimal,
                                             .Value = intVoltage * 0.1
                                             })
            ' Current follows the same parse-then-scale path as voltage, so a value that cannot be
            ' parsed is published as 0.0.
            Dim intCurrent = 0
            Integer.TryParse(recentrecord.DataValues(UPS_BATTERY_BATTERYCURRENT_DESC).ToString(), intCurrent)

            ' A raw value of 12 is published as 1.2. A negative raw value keeps its sign, so -12
            ' is published as -1.2.
            dataStore.UpdateObjectModelValue(New MetricObjectModelValue With {
                                             .ObjectModelKey = String.Format("{0}.Current", ShortName),
                                             .ValueType = IMetricObjectModelValue.ValueTypes.Decimal,
                                             .Value = intCurrent * 0.1
                                             })
            ' Temperature is passed through without the tenth scaling applied to voltage and
            ' current.
            dataStore.UpdateObjectModelValue(New MetricObjectModelValue With {
                                             .ObjectModelKey = String.Format("{0}.Temperature", ShortName),
                                             .ValueType = IMetricObjectModelValue.ValueTypes.Integer,
                                             .Value = recentrecord.DataValues(UPS_BATTERY_BATTERYTEMPERATURE_DESC)
                                             })
        End Sub

        ''' <summary>
        ''' Builds the same thirteen scalar get instructions on every call. The target key,
        ''' configuration, store and pre-gather results are not read.
        ''' </summary>
        Public Function GetPeriodicCollectionInstructions(targetKey As String, configurationInformation As String, dataStore As IMetricDataStore, preGatherResults As Dictionary(Of String, Object)) As List(Of IDataGatherInstruction) Implements IMetricTemplate.GetPeriodicCollectionInstructions
            Dim gatherInstructions = New List(Of IDataGatherInstruction)
            ' Each OID gets the ".0" suffix here, and AddValueIfExists adds the same suffix when
            ' looking up results, so the collected data keys match.
            gatherInstructions.Add(DataGatherInstruction.CreateSnmpGetInstruction(GetOidForScalarQuery(UPS_IDENT_MANUFACTURER_OID)))
            gatherInstructions.Add(DataGatherInstruction.CreateSnmpGetInstruction(GetOidForScalarQuery(UPS_IDENT_MODEL_OID)))
            gatherInstructions.Add(DataGatherInstruction.CreateSnmpGetInstruction(GetOidForScalarQuery(UPS_IDENT_UPSSOFTWAREVERSION_OID)))
            gatherInstructions.Add(DataGatherInstruction.CreateSnmpGetInstruction(GetOidForScalarQuery(UPS_IDENT_AGENTSOFTWAREVERSION_OID)))
            gatherInstructions.Add(DataGatherInstruction.CreateSnmpGetInstruction(GetOidForScalarQuery(UPS_IDENT_NAME_OID)))
            gatherInstructions.Add(DataGatherInstruction.CreateSnmpGetInstruction(GetOidForScalarQuery(UPS_IDENT_ATTACHEDDEVICES_OID)))
            ' The battery-group requests start here, in the same order as their lookups in
            ' ConvertCollectedDataToRecords.
            gatherInstructions.Add(DataGatherInstruction.CreateSnmpGetInstruction(GetOidForScalarQuery(UPS_BATTERY_BATTERYSTATUS_OID)))
            gatherInstructions.Add(DataGatherInstruction.CreateSnmpGetInstruction(GetOidForScalarQuery(UPS_BATTERY_SECONDSONBATTERY_OID)))
            gatherInstructions.Add(DataGatherInstruction.CreateSnmpGetInstruction(GetOidForScalarQuery(UPS_BATTERY_ESTIMATEDMINUTESREMAINING_OID)))
            gatherInstructions.Add(DataGatherInstruction.CreateSnmpGetInstruction(GetOidForScalarQuery(UPS_BATTERY_ESTIMATEDCHARGEREMAINING_OID)))
            gatherInstructions.Add(DataGatherInstruction.CreateSnmpGetInstruction(GetOidForScalarQuery(UPS_BATTERY_BATTERYVOLTAGE_OID)))
            gatherInstructions.Add(DataGatherInstruction.CreateSnmpGetInstruction(GetOidForScalarQuery(UPS_BATTERY_BATTERYCURRENT_OID)))
            gatherInstructions.Add(DataGatherInstruction.CreateSnmpGetInstruction(GetOidForScalarQuery(UPS_BATTERY_BATTERYTEMPERATURE_OID)))

            ' Always holds thirteen instructions, one for each OID constant.
            Return gatherInstructions
        End Function

        ''' <summary>
        ''' Turns one poll's results into a single record, adds it to the store and returns it in a
        ''' one-element list. Every column is filled even when a value was not collected.
        ''' </summary>
        Public Function ConvertCollectedDataToRecords(targetKey As String, collectedData As Dictionary(Of String, Object), dataStore As IMetricDataStore) As List(Of IMetricVirtualRecord) Implements IMetricTemplate.ConvertCollectedDataToRecords
            Dim response = New List(Of IMetricVirtualRecord)
            Dim currentRecord = New MetricVirtualRecord()
            ' A fixed key, because each target has only one record per poll.
            currentRecord.RecordKey = "0"
            ' Missing text values default to an empty string, so UpdateMetricObjectModelValues
            ' always finds these columns.
            AddValueIfExists(currentRecord, collectedData, UPS_IDENT_MANUFACTURER_OID, UPS_IDENT_MANUFACTURER_DESC2, "")
            AddValueIfExists(currentRecord, collectedData, UPS_IDENT_MODEL_OID, UPS_IDENT_MODEL_DESC, "")
            AddValueIfExists(currentRecord, collectedData, UPS_IDENT_UPSSOFTWAREVERSION_OID, UPS_IDENT_UPSSOFTWAREVERSION_DESC, "")
            AddValueIfExists(currentRecord, collectedData, UPS_IDENT_AGENTSOFTWAREVERSION_OID, UPS_IDENT_AGENTSOFTWAREVERSION_DESC, "")
            AddValueIfExists(currentRecord, collectedData, UPS_IDENT_NAME_OID, UPS_IDENT_NAME_DESC, "")
            AddValueIfExists(currentRecord, collectedData, UPS_IDENT_ATTACHEDDEVICES_OID, UPS_IDENT_ATTACHEDDEVICES_DESC, "")
            ' The default is Unknown in the status enum, so a missing status reading is published as
            ' "Unknown" rather than failing the cast.
            AddValueIfExists(currentRecord, collectedData, UPS_BATTERY_BATTERYSTATUS_OID, UPS_BATTERY_BATTERYSTATUS_DESC, CInt(_upsBattery_BatteryStatusMapping.Unknown))
            ' Missing numeric readings default to 0. Published voltage and current then become
            ' 0.0, and the other numeric values are published as 0.
            AddValueIfExists(currentRecord, collectedData, UPS_BATTERY_SECONDSONBATTERY_OID, UPS_BATTERY_SECONDSONBATTERY_DESC, 0)
            AddValueIfExists(currentRecord, collectedData, UPS_BATTERY_ESTIMATEDMINUTESREMAINING_OID, UPS_BATTERY_ESTIMATEDMINUTESREMAINING_DESC, 0)
            AddValueIfExists(currentRecord, collectedData, UPS_BATTERY_ESTIMATEDCHARGEREMAINING_OID, UPS_BATTERY_ESTIMATEDCHARGEREMAINING_DESC, 0)
            AddValueIfExists(currentRecord, collectedData, UPS_BATTERY_BATTERYVOLTAGE_OID, UPS_BATTERY_BATTERYVOLTAGE_DESC, 0)
            AddValueIfExists(currentRecord, collectedData, UPS_BATTERY_BATTERYCURRENT_OID, UPS_BATTERY_BATTERYCURRENT_DESC, 0)
            AddValueIfExists(currentRecord, collectedData, UPS_BATTERY_BATTERYTEMPERATURE_OID, UPS_BATTERY_BATTERYTEMPERATURE_DESC, 0)

            ' The record goes into the store before it is returned, so a later call to
            ' UpdateMetricObjectModelValues can read it back as the most recent record.
            dataStore.AddVirtualRecord(currentRecord)
            ' The list always holds exactly one record.
            response.Add(currentRecord)
            Return response
        End Function


        ''' <summary>
        ''' No pre-enumeration step is needed, because the template collects scalars only. Nothing
        ''' is returned rather than an empty list.
        ''' </summary>
        Public Function GetPreArrayEnumerationInstructions() As List(Of IDataGatherInstruction) Implements IMetricTemplate.GetPreArrayEnumerationInstructions
            Return Nothing
        End Function

        ''' <summary>
        ''' No array enumeration takes place, so Nothing is returned whatever results are passed in.
        ''' </summary>
        Public Function GetArrayEnumerationInstructions(preEnumerationResults As Dictionary(Of String, Object)) As List(Of IDataGatherInstruction) Implements IMetricTemplate.GetArrayEnumerationInstructions
            Return Nothing
        End Function

        ''' <summary>
        ''' Target keys are never derived from enumeration here, so Nothing is returned.
        ''' </summary>
        Public Function ConvertArrayEnumerationToTargetKeys(configurationInformation As String, collectedData As Dictionary(Of String, Object)) As List(Of String) Implements IMetricTemplate.ConvertArrayEnumerationToTargetKeys
            Return Nothing
        End Function

        ''' <summary>
        ''' No gathering is needed before periodic collection, so Nothing is returned.
        ''' </summary>
        Public Function GetPreCollectionInstructions(targetKey As String, configurationInformation As String, dataStore As IMetricDataStore) As List(Of IDataGatherInstruction) Implements IMetricTemplate.GetPreCollectionInstructions
            Return Nothing
        End Function

        ''' <summary>
        ''' Offers no charts: an empty list is returned whatever includeSpecficCharts is.
        ''' </summary>
        Public Function GetAvailableCharts(dataStore As IMetricDataStore, includeSpecficCharts As Boolean) As List(Of IMetricAvailableChart) Implements IMetricTemplate.GetAvailableCharts
            Return New List(Of IMetricAvailableChart)
        End Function

        ''' <summary>
        ''' Returns an empty chart object for any key and date range.
        ''' </summary>
        Public Function GetChartInformation(chartKey As String, dataStore As IMetricDataStore, startDate As Date, endDate As Date) As IMetricChartInformation Implements IMetricTemplate.GetChartInformation
            Return New MetricChartInformation()
        End Function

        ''' <summary>
        ''' Publishes no summary values. Only UpdateMetricObjectModelValues writes to the object
        ''' model.
        ''' </summary>
        Public Sub UpdateMetricObjectSummaryValues(dataStore As IMetricDataStore) Implements IMetricTemplate.UpdateMetricObjectSummaryValues
        End Sub

        ''' <summary>
        ''' Adds the ".0" instance suffix for a scalar SNMP value. For example,
        ''' ".1.3.6.1.2.1.33.1.2.5" becomes ".1.3.6.1.2.1.33.1.2.5.0".
        ''' </summary>
        Private Function GetOidForScalarQuery(baseOid As String) As String
            Return String.Concat(baseOid, ".0")
        End Function

        ''' <summary>
        ''' Writes one column into the record: the collected SNMP value when present, otherwise the
        ''' given default. The column is always added.
        ''' </summary>
        Private Sub AddValueIfExists(mvr As MetricVirtualRecord, collectedData As Dictionary(Of String, Object), baseOid As String, columnName As String, defaultValue As Object)
            ' Must use the same suffixing as the collection instructions, or no lookup would match
            ' and every column would take its default.
            Dim combinedOid As String = GetOidForScalarQuery(baseOid)
            ' Lookup is by exact string, so a result stored under the OID without ".0" counts as
            ' missing.
            If collectedData.ContainsKey(combinedOid) Then
                ' Each collected entry must be an IMetricDataSnmp. DirectCast throws for any other
                ' type instead of falling back to the default.
                Dim metricData = DirectCast(collectedData(combinedOid), IMetricDataSnmp)
                ' Dictionary Add throws if the column already exists, so each column name may be
                ' written only once per record. The thirteen description constants are all
                ' different.
                mvr.DataValues.Add(columnName, metricData.DataValue)
            Else
                ' The default is stored as given: an empty string for text, 0 for measurements,
                ' and the Unknown code for status.
                mvr.DataValues.Add(columnName, defaultValue)
            End If
        End Sub
    End Class
End Namespace
