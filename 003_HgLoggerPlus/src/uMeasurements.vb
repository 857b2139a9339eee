' Holds one instrument measurement record and moves it between three forms: fixed-width ASCII
' lines received from the instrument, rows of the Measurements table in SQLite, and separated text
' for export. LoadFromASCIITransmission slices a line into fields and fills the record. Post
' writes every field by column name, and Load reads a row back by column position, so Post's
' column list and Load's read order must stay in step with the table. Clear defines the empty
' state that New starts from. The string lookups below compare names case-insensitively because of
' Option Compare Text.
Option Compare Text
Imports HgLoggerPlusUtilities
Imports System.Data.SQLite
Imports WelmeTia.Utilities

Public Module uMeasurements
	Public Const Cleaning = "Cleaning"
	Public Const Zero = "Zero"
	Public Const Continuous = "Continuous"
	Public Const Measuring = "Measuring"
	''' <summary>
	''' Placeholder for text fields with no value. Clear and Load use it for activity, cartridge and
	''' desorption flag, and Load also uses it for a missing name or label.
	''' </summary>
	Public Const UnknownActivity = "-"
	''' <summary>
	''' Cycle value a cleared record holds until a transmission or a row supplies one.
	''' </summary>
	Public Const DefaultABCycle = 300

	''' <summary>
	''' One measurement. The loaders set its public fields directly, and Post, Export and the
	''' by-name lookups read them.
	''' </summary>
	Public Class Measurement


		Public ID As Guid = Guid.NewGuid
		Public Name As String = ""
		Public Label As String = ""

		'Instrument source data
		Public InstrumentTime As Date
		Public InstrumentRxTimeLocal As Date
		Public InstrumentRxTimeUTC As Date
		''' <summary>
		''' Unix-second copies of the three times above, which LoadFromASCIITransmission derives.
		''' Clear sets them to -1.
		''' </summary>
		Public InstrumentTimeUnix As Integer
		Public InstrumentRxTimeUnixLocal As Integer
		Public InstrumentRxTimeUnixUTC As Integer
		Public InstrumentActivity As String
		Public InstrumentCartridge As String
		Public InstrumentZeroSubtraction As Boolean
		Public InstrumentDesorbtionFlag As String
		Public InstrumentEventFlag As Integer
		Public InstrumentABCycle As Integer
		Public InstrumentSampleVolume As Double
		Public InstrumentBaselineVoltage As Double
		Public InstrumentBaselineStdDev As Double
		Public InstrumentPeakMaxVoltage As Double
		Public InstrumentPeakArea As Double
		Public InstrumentConcentration As Double

		''' <summary>
		''' Order matters here: Clear empties ID, so the fresh Guid must be assigned after it,
		''' giving every constructed record its own ID.
		''' </summary>
		Public Sub New
			Me.Clear
			ID = Guid.NewGuid
		End Sub

		''' <summary>
		''' Resets every field to its no-data value: MinValue dates, -1 Unix times, the dash
		''' placeholder for text, and NaN for readings. ID is left as Guid.Empty, which
		''' LoadFromASCIITransmission takes as the sign to assign a new one.
		''' </summary>
		Public Sub Clear
			'Data registry initial values.
			ID = Guid.Empty
			Name = ""
			Label = ""
			InstrumentTime = Date.MinValue
			InstrumentRxTimeLocal = Date.MinValue
			InstrumentRxTimeUTC = Date.MinValue
			InstrumentTimeUnix = -1
			InstrumentRxTimeUnixLocal = -1
			InstrumentRxTimeUnixUTC = -1
			InstrumentActivity = UnknownActivity
			InstrumentCartridge = UnknownActivity
			InstrumentZeroSubtraction = False
			InstrumentDesorbtionFlag = UnknownActivity
			InstrumentEventFlag = 0
			InstrumentABCycle = DefaultABCycle
			InstrumentSampleVolume = Double.NaN
			InstrumentBaselineVoltage = Double.NaN
			InstrumentBaselineStdDev = Double.NaN
			InstrumentPeakMaxVoltage = Double.NaN
			InstrumentPeakArea = Double.NaN
			InstrumentConcentration = Double.NaN
		End Sub

		''' <summary>
		''' Returns peak area divided by sample volume times concentration, scaled by 1000. For
		''' example, volume 2, concentration 5 and area 100 give 1000 / 10 * 100 = 10000. Any input
		''' that is zero, negative or NaN (NaN fails every &gt; test) makes it return the neutral
		''' factor 1.
		''' </summary>
		Public Function CalculatedResponseFactor() As Double
			Dim Factor As Double

			If InstrumentSampleVolume > 0 AndAlso InstrumentPeakArea > 0 AndAlso InstrumentConcentration > 0 Then
				Factor = 1000 / (InstrumentSampleVolume * InstrumentConcentration) * InstrumentPeakArea
			Else
				Factor = 1
			End If

			Return Factor
		End Function

		''' <summary>
		''' Column names and values are paired by position. A new field must go into both arrays at
		''' the same index, and into Load's read sequence at its place in the table.
		''' </summary>
		Public Shared Sub Post(Sender As uMeasurements.Measurement, AConnection As SQLiteConnection)
			'Inserts or replaces.
			Db.PostData(AConnection,
			"Measurements",
			{"ID",
			"Name",
			"Label",
			"InstrumentTime",
			"InstrumentRxTimeLocal",
			"InstrumentRxTimeUTC",
			"InstrumentTimeUnix",
			"InstrumentRxTimeUnixLocal",
			"InstrumentRxTimeUnixUTC",
			"InstrumentActivity",
			"InstrumentCartridge",
			"InstrumentZeroSubtraction",
			"InstrumentDesorbtionFlag",
			"InstrumentEventFlag",
			"InstrumentABCycle",
			"InstrumentSampleVolume",
			"InstrumentBaselineVoltage",
			"InstrumentBaselineStdDev",
			"InstrumentPeakMaxVoltage",
			"InstrumentPeakArea",
			"InstrumentConcentration"},
			New Object() {Sender.ID,
			Sender.Name,
			Sender.Label,
			Sender.InstrumentTime,
			Sender.InstrumentRxTimeLocal,
			Sender.InstrumentRxTimeUTC,
			Sender.InstrumentTimeUnix,
			Sender.InstrumentRxTimeUnixLocal,
			Sender.InstrumentRxTimeUnixUTC,
			Sender.InstrumentActivity,
			Sender.InstrumentCartridge,
			Sender.InstrumentZeroSubtraction,
			Sender.InstrumentDesorbtionFlag,
			Sender.InstrumentEventFlag,
			Sender.InstrumentABCycle,
			Sender.InstrumentSampleVolume,
			Sender.InstrumentBaselineVoltage,
			Sender.InstrumentBaselineStdDev,
			Sender.InstrumentPeakMaxVoltage,
			Sender.InstrumentPeakArea,
			Sender.InstrumentConcentration
			})
		End Sub

		Public Sub Post(AConnection As SQLiteConnection)
			Post(Me, AConnection)
		End Sub

		''' <summary>
		''' Fetches the row whose ID equals the given number and fills Sender from it. If the query
		''' yields no reader, Sender is left unchanged. The Finally block cleans up the reader even
		''' when Load throws.
		''' </summary>
		Public Shared Sub Load(Sender As Measurement, AnID As Int64)
			Dim Reader As SQLiteDataReader
			Dim SQL As String

			SQL = "SELECT * FROM Measurements WHERE ID=" & AnID.ToString
			Reader = Db.QueryData(Nothing, SQL)
			If Not IsNothing(Reader) Then
				Try
					Load(Sender, Reader)
				Finally
					Db.CleanupReader(Reader,True)
				End Try
			End If
		End Sub

		''' <summary>
		''' Reads the current row by column ordinal, starting at 0 and stepping one column per field
		''' through PostInc, because SELECT * returns columns in table order. Moving or inserting a
		''' line here shifts every later field onto the wrong column.
		''' </summary>
		Public Shared Sub Load(Sender As Measurement, Reader As SQLiteDataReader)
			Dim i As Integer

			i = 0
			Sender.ID = Db.DBGuidDef(Reader, PostInc(i), "{DF5CA164-2F0B-496C-97ED-4810196077BF}")
			Sender.Name = Db.DBStringDef(Reader, PostInc(i), UnknownActivity)
			Sender.Label = Db.DBStringDef(Reader, PostInc(i), UnknownActivity)
			Sender.InstrumentTime = Db.DBDateTimeDef(Reader, PostInc(i), 0L)
			Sender.InstrumentRxTimeLocal = Db.DBDateTimeDef(Reader, PostInc(i), 0L)
			Sender.InstrumentRxTimeUTC = Db.DBDateTimeDef(Reader, PostInc(i), 0L)
			' Each read carries its own fallback argument, and these differ from Clear: Unix times
			' and the cycle get Integer.MinValue rather than -1 and 300.
			Sender.InstrumentTimeUnix = Db.DBInt32Def(Reader, PostInc(i), Integer.MinValue)
			Sender.InstrumentRxTimeUnixLocal = Db.DBInt32Def(Reader, PostInc(i), Integer.MinValue)
			Sender.InstrumentRxTimeUnixUTC = Db.DBInt32Def(Reader, PostInc(i), Integer.MinValue)
			Sender.InstrumentActivity = Db.DBStringDef(Reader, PostInc(i), UnknownActivity)
			Sender.InstrumentCartridge = Db.DBStringDef(Reader, PostInc(i), UnknownActivity)
			' Stored as an integer and turned back into a Boolean by IntegerToBoolean.
			Sender.InstrumentZeroSubtraction = IntegerToBoolean(Db.DBInt32Def(Reader, PostInc(i), Integer.MinValue))
			Sender.InstrumentDesorbtionFlag = Db.DBStringDef(Reader, PostInc(i), UnknownActivity)
			Sender.InstrumentEventFlag = Db.DBInt32Def(Reader, PostInc(i), 0)
			Sender.InstrumentABCycle = Db.DBInt32Def(Reader, PostInc(i), Integer.MinValue)
			Sender.InstrumentSampleVolume = Db.DBDoubleDef(Reader, PostInc(i), Double.NaN)
			Sender.InstrumentBaselineVoltage = Db.DBDoubleDef(Reader, PostInc(i), Double.NaN)
			Sender.InstrumentBaselineStdDev = Db.DBDoubleDef(Reader, PostInc(i), Double.NaN)
			Sender.InstrumentPeakMaxVoltage = Db.DBDoubleDef(Reader, PostInc(i), Double.NaN)
			Sender.InstrumentPeakArea = Db.DBDoubleDef(Reader, PostInc(i), (Double.NaN))
			Sender.InstrumentConcentration = Db.DBDoubleDef(Reader, PostInc(i), Double.NaN)
		End Sub

		''' <summary>
		''' Only the six numeric readings can be fetched. Any other name, including ID or a time
		''' field, returns NaN. Matching ignores case under Option Compare Text.
		''' </summary>
		Public Function ValueByName(AName As String) As Double
			Select Case AName
				Case "InstrumentSampleVolume"
					Return InstrumentSampleVolume
				Case "InstrumentBaselineVoltage"
					Return InstrumentBaselineVoltage
				Case "InstrumentBaselineStdDev"
					Return InstrumentBaselineStdDev
				Case "InstrumentPeakMaxVoltage"
					Return InstrumentPeakMaxVoltage
				Case "InstrumentPeakArea"
					Return InstrumentPeakArea
				Case "InstrumentConcentration"
					Return InstrumentConcentration
			End Select

			Return Double.NaN
		End Function

		Public Sub Load(AnID As Long)
			Load(Me,AnID)
		End Sub

		Public Sub Load(Reader As SQLiteDataReader)
			Load(Me,Reader)
		End Sub

		''' <summary>
		''' Parses one fixed-width instrument line into Sender. Each field is cut by start and
		''' length from one of two column tables and then trimmed. The time is converted with the
		''' yy-MM-dd HH:mm:ss pattern, whose 17 characters match the width of field 1. Integers go
		''' through Int32.Parse, and readings use a period decimal separator whatever the machine
		''' culture. Name and label come from the caller, and the receive times come from
		''' AComputerTime.
		''' </summary>
		Public Shared Sub LoadFromASCIITransmission(Sender As uMeasurements.Measurement, AName As String, ALabel As String, ALine As String, AComputerTime As DateTime)
			'Column definition indexes.
			Dim ColDataFrom As Integer = 0
			Dim ColDataLen As Integer = 1
			' Rows are field indexes: column 0 is the start offset and column 1 the length, as
			' ColDataFrom and ColDataLen name them. The serial-number layout widens ABCycle and
			' PeakMaxVoltage and moves the fields after them further right.
			Dim ColDataDefinition As Integer(,)
			Dim ColDataDefinitionWithSerialNumber As Integer(,)
			Dim FieldInstrumentTime As Integer
			Dim FieldInstrumentActivity As Integer
			Dim FieldInstrumentCartridge As Integer
			Dim FieldInstrumentZeroSubtraction As Integer
			Dim FieldInstrumentDesorbtionFlag As Integer
			Dim FieldInstrumentEventFlag As Integer
			Dim FieldInstrumentABCycle As Integer
			Dim FieldInstrumentSampleVolume As Integer
			Dim FieldInstrumentBaselineVoltage As Integer
			Dim FieldInstrumentBaselineStdDev As Integer
			Dim FieldInstrumentPeakMaxVoltage As Integer
			Dim FieldInstrumentPeakArea As Integer
			Dim FieldInstrumentConcentration As Integer

			Dim Fields As String()
			Dim i As Integer

			'Column definitions for ASCII transmission lines.
			'Without serial numbers.
			ColDataDefinition = New Integer(,) {
				{00, 17}, '1: Sample time. 17 chars.
				{18, 4}, '2: BaselineActivity. 4 chars.
				{23, 1}, '3: BaselineCartridge. 1 char.
				{24, 1}, '4: BaselineZeroSubtraction. 1 char.
				{25, 4}, '5: NextActivity. 4 chars.
				{29, 1}, '6: NextCartridge. 1 char.
				{31, 5}, '7: EventFlag. 5 chars.
				{37, 7}, '8: ABCycle. 7 chars.
				{45, 5}, '9: SampleVolume. 5 chars.
				{50, 7}, '10: BaselineVoltage. 7 chars.
				{58, 5}, '11: BaselineStdDev. 5 chars.
				{64, 7}, '12: PeakMaxVoltage. 7 chars.
				{73, 7}} '13 PeakArea. 7 chars. Last field. Concentration not provided.
			'With serial numbers.
			ColDataDefinitionWithSerialNumber = New Integer(,) {
				{00, 17}, '1: Sample time. 17 chars.
				{18, 4}, '2: BaselineActivity. 4 chars.
				{23, 1}, '3: BaselineCartridge. 1 char.
				{24, 1}, '4: BaselineZeroSubtraction. 1 char.
				{25, 4}, '5: NextActivity. 4 chars.
				{29, 1}, '6: NextCartridge. 1 char.
				{31, 5}, '7: EventFlag. 5 chars.
				{37, 9}, '8: ABCycle. 9 chars.
				{47, 5}, '9: SampleVolume. 5 chars.
				{53, 7}, '10: BaselineVoltage. 7 chars.
				{61, 5}, '11: BaselineStdDev. 5 chars.
				{67, 10}, '12: PeakMaxVoltage. 10 chars.
				{78, 7}} '13 PeakArea. 7 chars. Last field. Concentration not provided.

			' Numbers the fields 0 to 13 in layout order. ReDim to the last index gives Fields one
			' slot per field.
			i = 0
			FieldInstrumentTime = PostInc(i)
			FieldInstrumentActivity = PostInc(i)
			FieldInstrumentCartridge = PostInc(i)
			FieldInstrumentZeroSubtraction = PostInc(i)
			FieldInstrumentDesorbtionFlag = PostInc(i)
			FieldInstrumentEventFlag = PostInc(i)
			FieldInstrumentABCycle = PostInc(i)
			FieldInstrumentSampleVolume = PostInc(i)
			FieldInstrumentBaselineVoltage = PostInc(i)
			FieldInstrumentBaselineStdDev = PostInc(i)
			FieldInstrumentPeakMaxVoltage = PostInc(i)
			FieldInstrumentPeakArea = PostInc(i)
			FieldInstrumentConcentration = PostInc(i)
			ReDim Fields(FieldInstrumentConcentration)

			'Ensures required padding chars
			Dim HasSerialNumber As Boolean = ALine.Length > 83
			ALine += Space(5)

			For i = FieldInstrumentTime To FieldInstrumentConcentration
				If HasSerialNumber Then
					Fields(i) = ALine.Substring(
					ColDataDefinitionWithSerialNumber(i, ColDataFrom),
					ColDataDefinitionWithSerialNumber(i, ColDataLen))
				Else
					Fields(i) = ALine.Substring(
					ColDataDefinition(i, ColDataFrom),
					ColDataDefinition(i, ColDataLen))
				End If
				' Trimming strips the padding and filler spaces, so an all-blank column becomes an
				' empty string.
				Fields(i) = Fields(i).Trim
			Next

			Sender.Name = AName
			Sender.Label = ALabel
			' An existing ID is kept, so parsing again into the same object keeps its identity.
			' Only a cleared record (Guid.Empty) gets a fresh one.
			If Sender.ID = Guid.Empty Then
				Sender.ID = Guid.NewGuid
			End If
			Sender.InstrumentTime = StringToDateTime("yy-MM-dd HH:mm:ss", Fields(FieldInstrumentTime))
			' Local receives the computer time as given; UTC receives it converted to universal time.
			Sender.InstrumentRxTimeLocal = AComputerTime
			Sender.InstrumentRxTimeUTC = AComputerTime.ToUniversalTime
			' The Unix times are derived from the Date fields already set, so these lines must
			' stay after the three assignments above.
			Sender.InstrumentTimeUnix = DateTimeToUnixTime(Sender.InstrumentTime)
			Sender.InstrumentRxTimeUnixLocal = DateTimeToUnixTime(Sender.InstrumentRxTimeLocal)
			Sender.InstrumentRxTimeUnixUTC = DateTimeToUnixTime(Sender.InstrumentRxTimeUTC)
			' The raw 4-character activity code is replaced by the friendly name from the
			' utilities library.
			Sender.InstrumentActivity = HgLoggerPlusUtilities.Constants.GetFriendlyMeasurementOnlyActivityName(Fields(FieldInstrumentActivity))
			Sender.InstrumentCartridge = Fields(FieldInstrumentCartridge)
			' Any non-blank character in the one-character column means zero subtraction is on.
			If String.IsNullOrWhiteSpace(Fields(FieldInstrumentZeroSubtraction)) Then
				Sender.InstrumentZeroSubtraction = False
			Else
				Sender.InstrumentZeroSubtraction = True
			End If
			Sender.InstrumentDesorbtionFlag = Fields(FieldInstrumentDesorbtionFlag)
			' Int32.Parse throws on a blank or non-numeric column. The exception reaches the
			' caller with Sender only partly filled.
			Sender.InstrumentEventFlag = Int32.Parse(Fields(FieldInstrumentEventFlag))
			Sender.InstrumentABCycle = Int32.Parse(Fields(FieldInstrumentABCycle))
			Sender.InstrumentSampleVolume = StringTools.StringToDouble(Fields(FieldInstrumentSampleVolume), StringTools.GetPeriodDecimalSeparatorCulture())
			Sender.InstrumentBaselineVoltage = StringTools.StringToDouble(Fields(FieldInstrumentBaselineVoltage), StringTools.GetPeriodDecimalSeparatorCulture())
			Sender.InstrumentBaselineStdDev = StringTools.StringToDouble(Fields(FieldInstrumentBaselineStdDev), StringTools.GetPeriodDecimalSeparatorCulture())
			Sender.InstrumentPeakMaxVoltage = StringTools.StringToDouble(Fields(FieldInstrumentPeakMaxVoltage), StringTools.GetPeriodDecimalSeparatorCulture())
			Sender.InstrumentPeakArea = StringTools.StringToDouble(Fields(FieldInstrumentPeakArea), StringTools.GetPeriodDecimalSeparatorCulture())
			Sender.InstrumentConcentration = StringTools.StringToDouble(Fields(FieldInstrumentConcentration), StringTools.GetPeriodDecimalSeparatorCulture())
		End Sub

		Public Sub LoadFromASCIITransmission(AName As String, ALabel As String, ALine As String, AComputerTime As DateTime)
			LoadFromASCIITransmission(Me, AName, ALabel, ALine, AComputerTime)
		End Sub

		''' <summary>
		''' Writes the fields in fixed order, each followed by ASeparator, so the result ends with a
		''' separator. The three Unix times are left out. Dates use yyyy/MM/dd HH:mm:ss, where '/'
		''' becomes the current culture's date separator. F3 and F7 also use the current culture's
		''' decimal separator, and PeakArea uses default formatting. With AQuote each value is
		''' wrapped in double quotes.
		''' </summary>
		Public Function Export(ASeparator As String, Optional AQuote As Boolean = False) As String
			Dim b As New System.Text.StringBuilder

			If AQuote Then
				b.AppendFormat("{0}{1}{0}{2}", """", ID, ASeparator)
				b.AppendFormat("{0}{1}{0}{2}", """", Name, ASeparator)
				b.AppendFormat("{0}{1}{0}{2}", """", Label, ASeparator)
				b.AppendFormat("{0}{1:yyyy/MM/dd HH:mm:ss}{0}{2}", """", InstrumentTime, ASeparator)
				b.AppendFormat("{0}{1:yyyy/MM/dd HH:mm:ss}{0}{2}", """", InstrumentRxTimeLocal, ASeparator)
				b.AppendFormat("{0}{1:yyyy/MM/dd HH:mm:ss}{0}{2}", """", InstrumentRxTimeUTC, ASeparator)
				b.AppendFormat("{0}{1}{0}{2}", """", InstrumentActivity, ASeparator)
				b.AppendFormat("{0}{1}{0}{2}", """", InstrumentCartridge, ASeparator)
				b.AppendFormat("{0}{1}{0}{2}", """", BooleanToOnOff(InstrumentZeroSubtraction), ASeparator)
				b.AppendFormat("{0}{1}{0}{2}", """", InstrumentDesorbtionFlag, ASeparator)
				b.AppendFormat("{0}{1}{0}{2}", """", InstrumentEventFlag, ASeparator)
				b.AppendFormat("{0}{1}{0}{2}", """", InstrumentABCycle, ASeparator)
				b.AppendFormat("{0}{1:F3}{0}{2}", """", InstrumentSampleVolume, ASeparator)
				b.AppendFormat("{0}{1:F3}{0}{2}", """", InstrumentBaselineVoltage, ASeparator)
				b.AppendFormat("{0}{1:F3}{0}{2}", """", InstrumentBaselineStdDev, ASeparator)
				b.AppendFormat("{0}{1:F3}{0}{2}", """", InstrumentPeakMaxVoltage, ASeparator)
				b.AppendFormat("{0}{1}{0}{2}", """", InstrumentPeakArea, ASeparator)
				b.AppendFormat("{0}{1:F7}{0}{2}", """", InstrumentConcentration, ASeparator)
			Else
				b.AppendFormat("{0}{1}", ID, ASeparator)
				b.AppendFormat("{0}{1}", Name , ASeparator )
				b.AppendFormat("{0}{1}", Label , ASeparator )
				b.AppendFormat("{0:yyyy/MM/dd HH:mm:ss}{1}", InstrumentTime, ASeparator)
				b.AppendFormat("{0:yyyy/MM/dd HH:mm:ss}{1}", InstrumentRxTimeLocal, ASeparator)
				b.AppendFormat("{0:yyyy/MM/dd HH:mm:ss}{1}", InstrumentRxTimeUTC, ASeparator)
				b.AppendFormat("{0}{1}", InstrumentActivity, ASeparator)
				b.AppendFormat("{0}{1}", InstrumentCartridge, ASeparator)
				b.AppendFormat("{0}{1}", BooleanToOnOff(InstrumentZeroSubtraction), ASeparator)
				b.AppendFormat("{0}{1}", InstrumentDesorbtionFlag, ASeparator)
				b.AppendFormat("{0}{1}", InstrumentEventFlag, ASeparator)
				b.AppendFormat("{0}{1}", InstrumentABCycle, ASeparator)
				b.AppendFormat("{0:F3}{1}", InstrumentSampleVolume, ASeparator)
				b.AppendFormat("{0:F3}{1}", InstrumentBaselineVoltage, ASeparator)
				b.AppendFormat("{0:F3}{1}", InstrumentBaselineStdDev, ASeparator)
				b.AppendFormat("{0:F3}{1}", InstrumentPeakMaxVoltage, ASeparator)
				b.AppendFormat("{0}{1}", InstrumentPeakArea, ASeparator)
				b.AppendFormat("{0:F7}{1}", InstrumentConcentration, ASeparator)
			End If

			Return b.ToString
		End Function

		''' <summary>
		''' Formats one field by name with the same formats as Export, so a chosen column list gives
		''' the same text as the full export, and it can also return the Unix times. Names match
		''' case-insensitively. An unknown name gives the text Column not found instead of an error,
		''' quoted as well when AQuote is set.
		''' </summary>
		Public Function PropertyStringByName(AName As String, Optional AQuote As Boolean = False) As String
			Dim v As String

			Select Case AName
			Case "ID"
				v = ID.ToString
			Case "Name"
				v = Name
			Case "Label"
				v = Label
			Case "InstrumentTime"
				v = $"{InstrumentTime:yyyy/MM/dd HH:mm:ss}"
			Case "InstrumentRxTimeLocal"
				v = $"{InstrumentRxTimeLocal:yyyy/MM/dd HH:mm:ss}"
			Case "InstrumentRxTimeUTC"
				v = $"{InstrumentRxTimeUTC:yyyy/MM/dd HH:mm:ss}"
			Case "InstrumentTimeUnix"
				v = InstrumentTimeUnix.ToString
			Case "InstrumentRxTimeUnixLocal"
				v = InstrumentRxTimeUnixLocal.ToString
			Case "InstrumentRxTimeUnixUTC"
				v = InstrumentRxTimeUnixUTC.ToString
			Case "InstrumentActivity"
				v = InstrumentActivity
			Case "InstrumentCartridge"
				v = InstrumentCartridge
			Case "InstrumentZeroSubtraction"
				v = BooleanToOnOff(InstrumentZeroSubtraction)
			Case "InstrumentDesorbtionFlag"
				v = InstrumentDesorbtionFlag
			Case "InstrumentEventFlag"
				v = InstrumentEventFlag.ToString
			Case "InstrumentABCycle"
				v = InstrumentABCycle.ToString
			Case "InstrumentSampleVolume"
				v = $"{InstrumentSampleVolume:F3}"
			Case "InstrumentBaselineVoltage"
				v = $"{InstrumentBaselineVoltage:F3}"
			Case "InstrumentBaselineStdDev"
				v = $"{InstrumentBaselineStdDev:F3}"
			Case "InstrumentPeakMaxVoltage"
				v = $"{InstrumentPeakMaxVoltage:F3}"
			Case "InstrumentPeakArea"
				v = InstrumentPeakArea.ToString
			Case "InstrumentConcentration"
				v = $"{InstrumentConcentration:F7}"
			Case Else
				v = "Column not found"
			End Select

			If AQuote Then
				Return uHgLoggerPlusGlobal.DoubleQuoted(v)
			Else
				Return v
			End If
		End Function

		''' <summary>
		''' Column order comes from AColumns, and each value is followed by ASeparator, including a
		''' trailing one. An empty list gives an empty string.
		''' </summary>
		Public Function Export(ASeparator As String, AColumns As List(Of String), Optional AQuote As Boolean = False) As String
			Dim i As Integer
			Dim b As New System.Text.StringBuilder

			For i = 0 To AColumns.Count - 1
				b.AppendFormat("{0}{1}", PropertyStringByName(AColumns(i), AQuote), ASeparator)
			Next

			Return b.ToString
		End Function

	End Class

End Module
