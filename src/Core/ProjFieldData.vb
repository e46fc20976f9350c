Imports System.Runtime.Serialization
Imports Microsoft.Office.Interop.MSProject

Namespace Core
	''' <summary>
	''' Project Field Data
	''' </summary>
	<DataContract(Name:="ProjFieldData")>
Public Class ProjFieldData
	Inherits ObservableObject

    ''' <summary>
    ''' Equality rests on FieldID alone, so two instances with the same ID are equal even when their
    ''' names, display names or sort positions differ. Collections that dedupe or search by Equals
    ''' treat them as one field.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
		' TypeOf is False for Nothing, so Equals(Nothing) returns False rather than throwing. A
		' subclass instance also passes this test and is compared by FieldID.
		If TypeOf obj Is ProjFieldData Then
			' The TypeOf test above has already passed, so this conversion cannot fail. Reading
			' FieldID through the property on both sides means the comparison uses whatever ID
			' each instance holds at this moment. That may be a value assigned after construction
			' or one restored by the serializer.
			Dim compareO = CType(obj, ProjFieldData)
			' Only the ID is compared. A display name refreshed on one copy does not make it
			' unequal to a stale copy of the same field.
			Return FieldID = compareO.FieldID
		End If
		' Reached for Nothing and for any object that is not a ProjFieldData. This includes a bare
		' number: passing the Long 42 returns False even against an instance whose FieldID is 42,
		' because only another ProjFieldData is ever compared by ID.
		Return False
	End Function

	''' <summary>
	''' Must hash the same member Equals compares, so equal instances land in the same bucket in a
	''' Dictionary or HashSet. If Equals gains another member, this must use it too.
	''' </summary>
	Public Overrides Function GetHashCode() As Integer
		' Equal FieldIDs always produce equal hashes, which is all a Dictionary or HashSet
		' requires. Different IDs can still share a hash; the collection then falls back to
		' Equals, which separates them by the full Long value. The result is read at the moment of
		' the call, so it follows any later change to FieldID.
		Return FieldID.GetHashCode()
	End Function

	''' <summary>
	''' Backing store for CustomSortID. It starts at 0 until the constructor or deserialization
	''' assigns it. That starting value matters for the first change notice, because the setter only
	''' raises when the value differs.
	''' </summary>
	Private _customSortID As Long

    ''' <summary>
    ''' FieldID is the identity used by Equals and GetHashCode. Changing it while the instance sits
    ''' in a hashed collection leaves it under the old hash, where lookups no longer find it.
    ''' </summary>
    Private _FieldID As Long
    ''' <summary>
    ''' The field ID
    ''' </summary>
    <DataMember(Name:="FieldID", Order:=1)>
    Public Property FieldID() As Long
        Get
            ' Equals, GetHashCode, the constructor's SortMap lookup and RefreshDisplayName all
            ' read the ID through this getter. An instance the serializer creates without a stored
            ' FieldID reports 0 here.
            Return _FieldID
        End Get
        Set(ByVal Value As Long)
            ' No change notice is raised here. Code that reacts to PropertyChanged does not see ID
            ' changes, and SortID is not recomputed when the ID changes after construction.
            _FieldID = Value
        End Set
    End Property

    ''' <summary>
    ''' Backing store for FieldName. RefreshDisplayName rebuilds the display name from this value
    ''' each time.
    ''' </summary>
    Private _FieldName As String
    ''' <summary>
    ''' The field name
    ''' </summary>
    <DataMember(Name:="FieldName", Order:=2)>
    Public Property FieldName() As String
        Get
            ' Returns the stored string as is, with no trimming or defaulting. An instance built
            ' with Nothing for the name returns Nothing. Because strings are immutable, a caller
            ' holding the returned value cannot alter the stored name through it.
            Return _FieldName
        End Get
        Set(ByVal Value As String)
            ' Changing the name does not update FieldDisplayName until RefreshDisplayName is
            ' called again.
            _FieldName = Value
        End Set
    End Property

    ''' <summary>
    ''' Backing store for FieldDisplayName. It holds either the constructor argument or FieldName
    ''' joined with the text returned from the scheduling tool.
    ''' </summary>
    Private _FieldDisplayName As String

    ''' <summary>
    ''' The field Display name
    ''' </summary>
    <DataMember(Name:="FieldDisplayName", Order:=3)>
    Public Property FieldDisplayName() As String
        Get
            ' Returns the last value written, whether it came from the constructor,
            ' RefreshDisplayName or the serializer. There is no fallback to FieldName when the
            ' stored value is Nothing or empty.
            Return _FieldDisplayName
        End Get
        Set(ByVal Value As String)
            ' Unlike CustomSortID, this setter calls no OnPropertyChanged. A new value written
            ' here, including the one RefreshDisplayName produces, reaches no PropertyChanged
            ' listener through this class.
            _FieldDisplayName = Value
        End Set
    End Property

    ''' <summary>
    ''' Backing store for the fixed sort position. In the shown code it is written only by the
    ''' constructor or by the serializer, never by the user sort.
    ''' </summary>
    Private _SortID As Long
    ''' <summary>
    ''' The Sort ID
    ''' </summary>
    <DataMember(Name:="SortID", Order:=4)>
    Public Property SortID() As Long
        Get
            ' Held as Long, while SortMap positions are UInt16. The fallback path in the
            ' constructor can therefore store values too large for the table. For example, an
            ' unlisted ID of 70000 gives SortID 70000, which fits here though it would not fit in
            ' a SortMap entry.
            Return _SortID
        End Get
        Set(ByVal Value As Long)
            ' Setting SortID does not touch CustomSortID. The two only match right after
            ' construction.
            _SortID = Value
        End Set
    End Property

    ''' <summary>
    ''' Sort ID for custom sort order
    ''' </summary>
    <DataMember(Name:="CustomSortID", Order:=5)>
    Public Property CustomSortID() As Long
		Get
			' DataMember on the property means the serializer reads through this getter and writes
			' through the setter below. Loading stored data therefore goes through the change
			' check.
			Return _customSortID
		End Get
		Set(ByVal value As Long)
			' The notice fires only on a real change. Assigning the current value again raises
			' nothing, so listeners are not triggered by repeated identical assignments.
			If _customSortID <> value Then
				' The backing field is updated before the notice is raised. A listener that reads
				' CustomSortID inside its handler therefore sees the new value, not the old one.
				_customSortID = value
				' The name passed must match the property name exactly, or listeners filtering on
				' "CustomSortID" will miss the change. Renaming the property means updating this
				' string.
				Call OnPropertyChanged("CustomSortID")
			End If
		End Set
	End Property

    ''' <summary>
    ''' Shared, so one table serves every instance. It stays Nothing until SortMap is first read.
    ''' </summary>
    Private Shared _sortMap As Dictionary(Of PjField, UInt16)

    ''' <summary>
    ''' Callers receive the live dictionary, not a copy. Adding, removing or changing entries
    ''' through it changes the SortID that later constructors assign to every new instance.
    ''' </summary>
    Public Shared ReadOnly Property SortMap As Dictionary(Of PjField, UInt16)
        Get
            ' The table is built once, on first read, and every later read returns the same
            ' instance.
            If _sortMap Is Nothing Then
                ' Each key may appear only once. The collection initializer calls Add for every
                ' entry, and a repeated key throws ArgumentException on first access, which
                ' surfaces from whichever constructor first reads SortMap. Positions run 1 to 849
                ' in listed order. The dictionary does not check positions for uniqueness, so two
                ' keys given the same position tie when sorted by SortID. Inserting an entry
                ' mid-table needs the later positions renumbered to keep the order strict. Values
                ' are UInt16, so a position above 65535 will not fit.
                _sortMap = New Dictionary(Of PjField, UInt16) From {
                    {CType(188743800, PjField), 1},
                    {CType(188744959, PjField), 2},
                    {CType(188743687, PjField), 3},
                    {CType(188743708, PjField), 4},
                    {CType(188743722, PjField), 5},
                    {CType(188743849, PjField), 6},
                    {CType(188743844, PjField), 7},
                    {CType(188744820, PjField), 8},
                    {CType(188743721, PjField), 9},
                    {CType(188743682, PjField), 10},
                    {CType(188744819, PjField), 11},
                    {CType(188744046, PjField), 12},
                    {CType(188745015, PjField), 13},
                    {CType(188744047, PjField), 14},
                    {CType(188743691, PjField), 15},
                    {CType(188743692, PjField), 16},
                    {CType(188744864, PjField), 17},
                    {CType(188744863, PjField), 18},
                    {CType(188744164, PjField), 19},
                    {CType(188744862, PjField), 20},
                    {CType(188744861, PjField), 21},
                    {CType(188744167, PjField), 22},
                    {CType(188744519, PjField), 23},
                    {CType(188744984, PjField), 24},
                    {CType(188744163, PjField), 25},
                    {CType(188744983, PjField), 26},
                    {CType(188744860, PjField), 27},
                    {CType(188744162, PjField), 28},
                    {CType(188744982, PjField), 29},
                    {CType(188744165, PjField), 30},
                    {CType(188744871, PjField), 31},
                    {CType(188744870, PjField), 32},
                    {CType(188744175, PjField), 33},
                    {CType(188744869, PjField), 34},
                    {CType(188744868, PjField), 35},
                    {CType(188744178, PjField), 36},
                    {CType(188744520, PjField), 37},
                    {CType(188744987, PjField), 38},
                    {CType(188744174, PjField), 39},
                    {CType(188744986, PjField), 40},
                    {CType(188744867, PjField), 41},
                    {CType(188744173, PjField), 42},
                    {CType(188744985, PjField), 43},
                    {CType(188744176, PjField), 44},
                    {CType(188744878, PjField), 45},
                    {CType(188744877, PjField), 46},
                    {CType(188744186, PjField), 47},
                    {CType(188744876, PjField), 48},
                    {CType(188744875, PjField), 49},
                    {CType(188744189, PjField), 50},
                    {CType(188744521, PjField), 51},
                    {CType(188744990, PjField), 52},
                    {CType(188744185, PjField), 53},
                    {CType(188744989, PjField), 54},
                    {CType(188744874, PjField), 55},
                    {CType(188744184, PjField), 56},
                    {CType(188744988, PjField), 57},
                    {CType(188744187, PjField), 58},
                    {CType(188744885, PjField), 59},
                    {CType(188744884, PjField), 60},
                    {CType(188744197, PjField), 61},
                    {CType(188744883, PjField), 62},
                    {CType(188744882, PjField), 63},
                    {CType(188744200, PjField), 64},
                    {CType(188744522, PjField), 65},
                    {CType(188744993, PjField), 66},
                    {CType(188744196, PjField), 67},
                    {CType(188744992, PjField), 68},
                    {CType(188744881, PjField), 69},
                    {CType(188744195, PjField), 70},
                    {CType(188744991, PjField), 71},
                    {CType(188744198, PjField), 72},
                    {CType(188744892, PjField), 73},
                    {CType(188744891, PjField), 74},
                    {CType(188744208, PjField), 75},
                    {CType(188744890, PjField), 76},
                    {CType(188744889, PjField), 77},
                    {CType(188744211, PjField), 78},
                    {CType(188744523, PjField), 79},
                    {CType(188744996, PjField), 80},
                    {CType(188744207, PjField), 81},
                    {CType(188744995, PjField), 82},
                    {CType(188744888, PjField), 83},
                    {CType(188744206, PjField), 84},
                    {CType(188744994, PjField), 85},
                    {CType(188744209, PjField), 86},
                    {CType(188744899, PjField), 87},
                    {CType(188744898, PjField), 88},
                    {CType(188744226, PjField), 89},
                    {CType(188744897, PjField), 90},
                    {CType(188744896, PjField), 91},
                    {CType(188744229, PjField), 92},
                    {CType(188744524, PjField), 93},
                    {CType(188744999, PjField), 94},
                    {CType(188744225, PjField), 95},
                    {CType(188744998, PjField), 96},
                    {CType(188744895, PjField), 97},
                    {CType(188744224, PjField), 98},
                    {CType(188744997, PjField), 99},
                    {CType(188744227, PjField), 100},
                    {CType(188744906, PjField), 101},
                    {CType(188744905, PjField), 102},
                    {CType(188744237, PjField), 103},
                    {CType(188744904, PjField), 104},
                    {CType(188744903, PjField), 105},
                    {CType(188744240, PjField), 106},
                    {CType(188744525, PjField), 107},
                    {CType(188745002, PjField), 108},
                    {CType(188744236, PjField), 109},
                    {CType(188745001, PjField), 110},
                    {CType(188744902, PjField), 111},
                    {CType(188744235, PjField), 112},
                    {CType(188745000, PjField), 113},
                    {CType(188744238, PjField), 114},
                    {CType(188744913, PjField), 115},
                    {CType(188744912, PjField), 116},
                    {CType(188744248, PjField), 117},
                    {CType(188744911, PjField), 118},
                    {CType(188744910, PjField), 119},
                    {CType(188744251, PjField), 120},
                    {CType(188744526, PjField), 121},
                    {CType(188745005, PjField), 122},
                    {CType(188744247, PjField), 123},
                    {CType(188745004, PjField), 124},
                    {CType(188744909, PjField), 125},
                    {CType(188744246, PjField), 126},
                    {CType(188745003, PjField), 127},
                    {CType(188744249, PjField), 128},
                    {CType(188744920, PjField), 129},
                    {CType(188744919, PjField), 130},
                    {CType(188744259, PjField), 131},
                    {CType(188744918, PjField), 132},
                    {CType(188744917, PjField), 133},
                    {CType(188744262, PjField), 134},
                    {CType(188744527, PjField), 135},
                    {CType(188745008, PjField), 136},
                    {CType(188744258, PjField), 137},
                    {CType(188745007, PjField), 138},
                    {CType(188744916, PjField), 139},
                    {CType(188744257, PjField), 140},
                    {CType(188745006, PjField), 141},
                    {CType(188744260, PjField), 142},
                    {CType(188744927, PjField), 143},
                    {CType(188744926, PjField), 144},
                    {CType(188744270, PjField), 145},
                    {CType(188744925, PjField), 146},
                    {CType(188744924, PjField), 147},
                    {CType(188744273, PjField), 148},
                    {CType(188744528, PjField), 149},
                    {CType(188745011, PjField), 150},
                    {CType(188744269, PjField), 151},
                    {CType(188745010, PjField), 152},
                    {CType(188744923, PjField), 153},
                    {CType(188744268, PjField), 154},
                    {CType(188745009, PjField), 155},
                    {CType(188744271, PjField), 156},
                    {CType(188744857, PjField), 157},
                    {CType(188744856, PjField), 158},
                    {CType(188743686, PjField), 159},
                    {CType(188744855, PjField), 160},
                    {CType(188744854, PjField), 161},
                    {CType(188743707, PjField), 162},
                    {CType(188744093, PjField), 163},
                    {CType(188744981, PjField), 164},
                    {CType(188743724, PjField), 165},
                    {CType(188744980, PjField), 166},
                    {CType(188744853, PjField), 167},
                    {CType(188743723, PjField), 168},
                    {CType(188744979, PjField), 169},
                    {CType(188743681, PjField), 170},
                    {CType(188744852, PjField), 171},
                    {CType(188744851, PjField), 172},
                    {CType(188744217, PjField), 173},
                    {CType(188743763, PjField), 174},
                    {CType(188744219, PjField), 175},
                    {CType(188744082, PjField), 176},
                    {CType(188744824, PjField), 177},
                    {CType(188743790, PjField), 178},
                    {CType(188743698, PjField), 179},
                    {CType(188743697, PjField), 180},
                    {CType(188743792, PjField), 181},
                    {CType(188743685, PjField), 182},
                    {CType(188743786, PjField), 183},
                    {CType(188743787, PjField), 184},
                    {CType(188743788, PjField), 185},
                    {CType(188743938, PjField), 186},
                    {CType(188743939, PjField), 187},
                    {CType(188743940, PjField), 188},
                    {CType(188743941, PjField), 189},
                    {CType(188743942, PjField), 190},
                    {CType(188743943, PjField), 191},
                    {CType(188743944, PjField), 192},
                    {CType(188744048, PjField), 193},
                    {CType(188743689, PjField), 194},
                    {CType(188743773, PjField), 195},
                    {CType(188743699, PjField), 196},
                    {CType(188743945, PjField), 197},
                    {CType(188743946, PjField), 198},
                    {CType(188743947, PjField), 199},
                    {CType(188743948, PjField), 200},
                    {CType(188743949, PjField), 201},
                    {CType(188743950, PjField), 202},
                    {CType(188743951, PjField), 203},
                    {CType(188743952, PjField), 204},
                    {CType(188743953, PjField), 205},
                    {CType(188743954, PjField), 206},
                    {CType(188744117, PjField), 207},
                    {CType(188743700, PjField), 208},
                    {CType(188744833, PjField), 209},
                    {CType(188744826, PjField), 210},
                    {CType(188744956, PjField), 211},
                    {CType(188744832, PjField), 212},
                    {CType(188744827, PjField), 213},
                    {CType(188744800, PjField), 214},
                    {CType(188743709, PjField), 215},
                    {CType(188743783, PjField), 216},
                    {CType(188743784, PjField), 217},
                    {CType(188743785, PjField), 218},
                    {CType(188743955, PjField), 219},
                    {CType(188743956, PjField), 220},
                    {CType(188743957, PjField), 221},
                    {CType(188743958, PjField), 222},
                    {CType(188743959, PjField), 223},
                    {CType(188743960, PjField), 224},
                    {CType(188743961, PjField), 225},
                    {CType(188744083, PjField), 226},
                    {CType(188744084, PjField), 227},
                    {CType(188744085, PjField), 228},
                    {CType(188744086, PjField), 229},
                    {CType(188744087, PjField), 230},
                    {CType(188744088, PjField), 231},
                    {CType(188744089, PjField), 232},
                    {CType(188744090, PjField), 233},
                    {CType(188744091, PjField), 234},
                    {CType(188744092, PjField), 235},
                    {CType(188744967, PjField), 236},
                    {CType(188743710, PjField), 237},
                    {CType(188744221, PjField), 238},
                    {CType(188743718, PjField), 239},
                    {CType(188743717, PjField), 240},
                    {CType(188744802, PjField), 241},
                    {CType(188743812, PjField), 242},
                    {CType(188744279, PjField), 243},
                    {CType(188744280, PjField), 244},
                    {CType(188744281, PjField), 245},
                    {CType(188744282, PjField), 246},
                    {CType(188744283, PjField), 247},
                    {CType(188744284, PjField), 248},
                    {CType(188744285, PjField), 249},
                    {CType(188744286, PjField), 250},
                    {CType(188744287, PjField), 251},
                    {CType(188744288, PjField), 252},
                    {CType(188744289, PjField), 253},
                    {CType(188744290, PjField), 254},
                    {CType(188744291, PjField), 255},
                    {CType(188744292, PjField), 256},
                    {CType(188744293, PjField), 257},
                    {CType(188744294, PjField), 258},
                    {CType(188744295, PjField), 259},
                    {CType(188744296, PjField), 260},
                    {CType(188744297, PjField), 261},
                    {CType(188744298, PjField), 262},
                    {CType(188744299, PjField), 263},
                    {CType(188744300, PjField), 264},
                    {CType(188744301, PjField), 265},
                    {CType(188744302, PjField), 266},
                    {CType(188744303, PjField), 267},
                    {CType(188744304, PjField), 268},
                    {CType(188744305, PjField), 269},
                    {CType(188744306, PjField), 270},
                    {CType(188744307, PjField), 271},
                    {CType(188744308, PjField), 272},
                    {CType(188744309, PjField), 273},
                    {CType(188744310, PjField), 274},
                    {CType(188744311, PjField), 275},
                    {CType(188744312, PjField), 276},
                    {CType(188744313, PjField), 277},
                    {CType(188744314, PjField), 278},
                    {CType(188744315, PjField), 279},
                    {CType(188744316, PjField), 280},
                    {CType(188744317, PjField), 281},
                    {CType(188744318, PjField), 282},
                    {CType(188744319, PjField), 283},
                    {CType(188744320, PjField), 284},
                    {CType(188744321, PjField), 285},
                    {CType(188744322, PjField), 286},
                    {CType(188744323, PjField), 287},
                    {CType(188744324, PjField), 288},
                    {CType(188744325, PjField), 289},
                    {CType(188744326, PjField), 290},
                    {CType(188744327, PjField), 291},
                    {CType(188744328, PjField), 292},
                    {CType(188744339, PjField), 293},
                    {CType(188744340, PjField), 294},
                    {CType(188744341, PjField), 295},
                    {CType(188744342, PjField), 296},
                    {CType(188744343, PjField), 297},
                    {CType(188744344, PjField), 298},
                    {CType(188744345, PjField), 299},
                    {CType(188744346, PjField), 300},
                    {CType(188744347, PjField), 301},
                    {CType(188744348, PjField), 302},
                    {CType(188744349, PjField), 303},
                    {CType(188744350, PjField), 304},
                    {CType(188744351, PjField), 305},
                    {CType(188744352, PjField), 306},
                    {CType(188744353, PjField), 307},
                    {CType(188744354, PjField), 308},
                    {CType(188744355, PjField), 309},
                    {CType(188744356, PjField), 310},
                    {CType(188744357, PjField), 311},
                    {CType(188744358, PjField), 312},
                    {CType(188744379, PjField), 313},
                    {CType(188744380, PjField), 314},
                    {CType(188744381, PjField), 315},
                    {CType(188744382, PjField), 316},
                    {CType(188744383, PjField), 317},
                    {CType(188744384, PjField), 318},
                    {CType(188744385, PjField), 319},
                    {CType(188744386, PjField), 320},
                    {CType(188744387, PjField), 321},
                    {CType(188744388, PjField), 322},
                    {CType(188744389, PjField), 323},
                    {CType(188744390, PjField), 324},
                    {CType(188744391, PjField), 325},
                    {CType(188744392, PjField), 326},
                    {CType(188744393, PjField), 327},
                    {CType(188744394, PjField), 328},
                    {CType(188744395, PjField), 329},
                    {CType(188744396, PjField), 330},
                    {CType(188744397, PjField), 331},
                    {CType(188744398, PjField), 332},
                    {CType(188744399, PjField), 333},
                    {CType(188744400, PjField), 334},
                    {CType(188744401, PjField), 335},
                    {CType(188744402, PjField), 336},
                    {CType(188744403, PjField), 337},
                    {CType(188744404, PjField), 338},
                    {CType(188744405, PjField), 339},
                    {CType(188744406, PjField), 340},
                    {CType(188744407, PjField), 341},
                    {CType(188744408, PjField), 342},
                    {CType(188744409, PjField), 343},
                    {CType(188744410, PjField), 344},
                    {CType(188744411, PjField), 345},
                    {CType(188744412, PjField), 346},
                    {CType(188744413, PjField), 347},
                    {CType(188744414, PjField), 348},
                    {CType(188744415, PjField), 349},
                    {CType(188744416, PjField), 350},
                    {CType(188744417, PjField), 351},
                    {CType(188744418, PjField), 352},
                    {CType(188744419, PjField), 353},
                    {CType(188744421, PjField), 354},
                    {CType(188744423, PjField), 355},
                    {CType(188744425, PjField), 356},
                    {CType(188744427, PjField), 357},
                    {CType(188744429, PjField), 358},
                    {CType(188744431, PjField), 359},
                    {CType(188744433, PjField), 360},
                    {CType(188744435, PjField), 361},
                    {CType(188744437, PjField), 362},
                    {CType(188744439, PjField), 363},
                    {CType(188744441, PjField), 364},
                    {CType(188744443, PjField), 365},
                    {CType(188744445, PjField), 366},
                    {CType(188744447, PjField), 367},
                    {CType(188744449, PjField), 368},
                    {CType(188744451, PjField), 369},
                    {CType(188744453, PjField), 370},
                    {CType(188744455, PjField), 371},
                    {CType(188744457, PjField), 372},
                    {CType(188744459, PjField), 373},
                    {CType(188744461, PjField), 374},
                    {CType(188744463, PjField), 375},
                    {CType(188744465, PjField), 376},
                    {CType(188744467, PjField), 377},
                    {CType(188744469, PjField), 378},
                    {CType(188744471, PjField), 379},
                    {CType(188744473, PjField), 380},
                    {CType(188744475, PjField), 381},
                    {CType(188744477, PjField), 382},
                    {CType(188744529, PjField), 383},
                    {CType(188744530, PjField), 384},
                    {CType(188744531, PjField), 385},
                    {CType(188744532, PjField), 386},
                    {CType(188744533, PjField), 387},
                    {CType(188744534, PjField), 388},
                    {CType(188744535, PjField), 389},
                    {CType(188744536, PjField), 390},
                    {CType(188744537, PjField), 391},
                    {CType(188744538, PjField), 392},
                    {CType(188744539, PjField), 393},
                    {CType(188744540, PjField), 394},
                    {CType(188744541, PjField), 395},
                    {CType(188744542, PjField), 396},
                    {CType(188744543, PjField), 397},
                    {CType(188744544, PjField), 398},
                    {CType(188744545, PjField), 399},
                    {CType(188744546, PjField), 400},
                    {CType(188744547, PjField), 401},
                    {CType(188744548, PjField), 402},
                    {CType(188744549, PjField), 403},
                    {CType(188744550, PjField), 404},
                    {CType(188744551, PjField), 405},
                    {CType(188744552, PjField), 406},
                    {CType(188744553, PjField), 407},
                    {CType(188744554, PjField), 408},
                    {CType(188744555, PjField), 409},
                    {CType(188744556, PjField), 410},
                    {CType(188744557, PjField), 411},
                    {CType(188744558, PjField), 412},
                    {CType(188744559, PjField), 413},
                    {CType(188744560, PjField), 414},
                    {CType(188744561, PjField), 415},
                    {CType(188744562, PjField), 416},
                    {CType(188744563, PjField), 417},
                    {CType(188744564, PjField), 418},
                    {CType(188744565, PjField), 419},
                    {CType(188744566, PjField), 420},
                    {CType(188744567, PjField), 421},
                    {CType(188744568, PjField), 422},
                    {CType(188744569, PjField), 423},
                    {CType(188744570, PjField), 424},
                    {CType(188744571, PjField), 425},
                    {CType(188744572, PjField), 426},
                    {CType(188744573, PjField), 427},
                    {CType(188744574, PjField), 428},
                    {CType(188744575, PjField), 429},
                    {CType(188744576, PjField), 430},
                    {CType(188744577, PjField), 431},
                    {CType(188744578, PjField), 432},
                    {CType(188744649, PjField), 433},
                    {CType(188744650, PjField), 434},
                    {CType(188744651, PjField), 435},
                    {CType(188744652, PjField), 436},
                    {CType(188744653, PjField), 437},
                    {CType(188744654, PjField), 438},
                    {CType(188744655, PjField), 439},
                    {CType(188744656, PjField), 440},
                    {CType(188744657, PjField), 441},
                    {CType(188744658, PjField), 442},
                    {CType(188744659, PjField), 443},
                    {CType(188744660, PjField), 444},
                    {CType(188744661, PjField), 445},
                    {CType(188744662, PjField), 446},
                    {CType(188744663, PjField), 447},
                    {CType(188744664, PjField), 448},
                    {CType(188744665, PjField), 449},
                    {CType(188744666, PjField), 450},
                    {CType(188744667, PjField), 451},
                    {CType(188744668, PjField), 452},
                    {CType(188744689, PjField), 453},
                    {CType(188744690, PjField), 454},
                    {CType(188744691, PjField), 455},
                    {CType(188744692, PjField), 456},
                    {CType(188744693, PjField), 457},
                    {CType(188744694, PjField), 458},
                    {CType(188744695, PjField), 459},
                    {CType(188744696, PjField), 460},
                    {CType(188744697, PjField), 461},
                    {CType(188744698, PjField), 462},
                    {CType(188744699, PjField), 463},
                    {CType(188744700, PjField), 464},
                    {CType(188744701, PjField), 465},
                    {CType(188744702, PjField), 466},
                    {CType(188744703, PjField), 467},
                    {CType(188744704, PjField), 468},
                    {CType(188744705, PjField), 469},
                    {CType(188744706, PjField), 470},
                    {CType(188744707, PjField), 471},
                    {CType(188744708, PjField), 472},
                    {CType(188744709, PjField), 473},
                    {CType(188744710, PjField), 474},
                    {CType(188744711, PjField), 475},
                    {CType(188744712, PjField), 476},
                    {CType(188744713, PjField), 477},
                    {CType(188744714, PjField), 478},
                    {CType(188744715, PjField), 479},
                    {CType(188744716, PjField), 480},
                    {CType(188744717, PjField), 481},
                    {CType(188744718, PjField), 482},
                    {CType(188744719, PjField), 483},
                    {CType(188744720, PjField), 484},
                    {CType(188744721, PjField), 485},
                    {CType(188744722, PjField), 486},
                    {CType(188744723, PjField), 487},
                    {CType(188744724, PjField), 488},
                    {CType(188744725, PjField), 489},
                    {CType(188744726, PjField), 490},
                    {CType(188744727, PjField), 491},
                    {CType(188744728, PjField), 492},
                    {CType(188744589, PjField), 493},
                    {CType(188744590, PjField), 494},
                    {CType(188744591, PjField), 495},
                    {CType(188744592, PjField), 496},
                    {CType(188744593, PjField), 497},
                    {CType(188744594, PjField), 498},
                    {CType(188744595, PjField), 499},
                    {CType(188744596, PjField), 500},
                    {CType(188744597, PjField), 501},
                    {CType(188744598, PjField), 502},
                    {CType(188744599, PjField), 503},
                    {CType(188744600, PjField), 504},
                    {CType(188744601, PjField), 505},
                    {CType(188744602, PjField), 506},
                    {CType(188744603, PjField), 507},
                    {CType(188744604, PjField), 508},
                    {CType(188744605, PjField), 509},
                    {CType(188744606, PjField), 510},
                    {CType(188744607, PjField), 511},
                    {CType(188744608, PjField), 512},
                    {CType(188744609, PjField), 513},
                    {CType(188744610, PjField), 514},
                    {CType(188744611, PjField), 515},
                    {CType(188744612, PjField), 516},
                    {CType(188744613, PjField), 517},
                    {CType(188744614, PjField), 518},
                    {CType(188744615, PjField), 519},
                    {CType(188744616, PjField), 520},
                    {CType(188744617, PjField), 521},
                    {CType(188744618, PjField), 522},
                    {CType(188744729, PjField), 523},
                    {CType(188744730, PjField), 524},
                    {CType(188744731, PjField), 525},
                    {CType(188744732, PjField), 526},
                    {CType(188744733, PjField), 527},
                    {CType(188744734, PjField), 528},
                    {CType(188744735, PjField), 529},
                    {CType(188744736, PjField), 530},
                    {CType(188744737, PjField), 531},
                    {CType(188744738, PjField), 532},
                    {CType(188744739, PjField), 533},
                    {CType(188744740, PjField), 534},
                    {CType(188744741, PjField), 535},
                    {CType(188744742, PjField), 536},
                    {CType(188744743, PjField), 537},
                    {CType(188744744, PjField), 538},
                    {CType(188744745, PjField), 539},
                    {CType(188744746, PjField), 540},
                    {CType(188744747, PjField), 541},
                    {CType(188744748, PjField), 542},
                    {CType(188744749, PjField), 543},
                    {CType(188744750, PjField), 544},
                    {CType(188744751, PjField), 545},
                    {CType(188744752, PjField), 546},
                    {CType(188744753, PjField), 547},
                    {CType(188744754, PjField), 548},
                    {CType(188744755, PjField), 549},
                    {CType(188744756, PjField), 550},
                    {CType(188744757, PjField), 551},
                    {CType(188744758, PjField), 552},
                    {CType(188744759, PjField), 553},
                    {CType(188744760, PjField), 554},
                    {CType(188744761, PjField), 555},
                    {CType(188744762, PjField), 556},
                    {CType(188744763, PjField), 557},
                    {CType(188744764, PjField), 558},
                    {CType(188744765, PjField), 559},
                    {CType(188744766, PjField), 560},
                    {CType(188744767, PjField), 561},
                    {CType(188744768, PjField), 562},
                    {CType(188744479, PjField), 563},
                    {CType(188744480, PjField), 564},
                    {CType(188744481, PjField), 565},
                    {CType(188744482, PjField), 566},
                    {CType(188744483, PjField), 567},
                    {CType(188744484, PjField), 568},
                    {CType(188744485, PjField), 569},
                    {CType(188744486, PjField), 570},
                    {CType(188744487, PjField), 571},
                    {CType(188744488, PjField), 572},
                    {CType(188744489, PjField), 573},
                    {CType(188744490, PjField), 574},
                    {CType(188744491, PjField), 575},
                    {CType(188744492, PjField), 576},
                    {CType(188744493, PjField), 577},
                    {CType(188744494, PjField), 578},
                    {CType(188744495, PjField), 579},
                    {CType(188744496, PjField), 580},
                    {CType(188744497, PjField), 581},
                    {CType(188744498, PjField), 582},
                    {CType(188744499, PjField), 583},
                    {CType(188744500, PjField), 584},
                    {CType(188744501, PjField), 585},
                    {CType(188744502, PjField), 586},
                    {CType(188744503, PjField), 587},
                    {CType(188744504, PjField), 588},
                    {CType(188744505, PjField), 589},
                    {CType(188744506, PjField), 590},
                    {CType(188744507, PjField), 591},
                    {CType(188744508, PjField), 592},
                    {CType(188744509, PjField), 593},
                    {CType(188744510, PjField), 594},
                    {CType(188744511, PjField), 595},
                    {CType(188744512, PjField), 596},
                    {CType(188744513, PjField), 597},
                    {CType(188744514, PjField), 598},
                    {CType(188744515, PjField), 599},
                    {CType(188744516, PjField), 600},
                    {CType(188744517, PjField), 601},
                    {CType(188744518, PjField), 602},
                    {CType(188744847, PjField), 603},
                    {CType(188744076, PjField), 604},
                    {CType(188743912, PjField), 605},
                    {CType(188743716, PjField), 606},
                    {CType(188743733, PjField), 607},
                    {CType(188743736, PjField), 608},
                    {CType(188743739, PjField), 609},
                    {CType(188743742, PjField), 610},
                    {CType(188743745, PjField), 611},
                    {CType(188743963, PjField), 612},
                    {CType(188743965, PjField), 613},
                    {CType(188743967, PjField), 614},
                    {CType(188743969, PjField), 615},
                    {CType(188743971, PjField), 616},
                    {CType(188744119, PjField), 617},
                    {CType(188744966, PjField), 618},
                    {CType(188743726, PjField), 619},
                    {CType(188743688, PjField), 620},
                    {CType(188743880, PjField), 621},
                    {CType(188743714, PjField), 622},
                    {CType(188743752, PjField), 623},
                    {CType(188743753, PjField), 624},
                    {CType(188743754, PjField), 625},
                    {CType(188743755, PjField), 626},
                    {CType(188743756, PjField), 627},
                    {CType(188743757, PjField), 628},
                    {CType(188743758, PjField), 629},
                    {CType(188743759, PjField), 630},
                    {CType(188743760, PjField), 631},
                    {CType(188743761, PjField), 632},
                    {CType(188743972, PjField), 633},
                    {CType(188743973, PjField), 634},
                    {CType(188743974, PjField), 635},
                    {CType(188743975, PjField), 636},
                    {CType(188743976, PjField), 637},
                    {CType(188743977, PjField), 638},
                    {CType(188743978, PjField), 639},
                    {CType(188743979, PjField), 640},
                    {CType(188743980, PjField), 641},
                    {CType(188743981, PjField), 642},
                    {CType(188743701, PjField), 643},
                    {CType(188744126, PjField), 644},
                    {CType(188744823, PjField), 645},
                    {CType(188743789, PjField), 646},
                    {CType(188743897, PjField), 647},
                    {CType(188743898, PjField), 648},
                    {CType(188743900, PjField), 649},
                    {CType(188744132, PjField), 650},
                    {CType(188743899, PjField), 651},
                    {CType(188743703, PjField), 652},
                    {CType(188744079, PjField), 653},
                    {CType(188745012, PjField), 654},
                    {CType(188744040, PjField), 655},
                    {CType(188743885, PjField), 656},
                    {CType(188743904, PjField), 657},
                    {CType(188744977, PjField), 658},
                    {CType(188744976, PjField), 659},
                    {CType(188744845, PjField), 660},
                    {CType(188744975, PjField), 661},
                    {CType(188743720, PjField), 662},
                    {CType(188743719, PjField), 663},
                    {CType(188743933, PjField), 664},
                    {CType(188743932, PjField), 665},
                    {CType(188743778, PjField), 666},
                    {CType(188744960, PjField), 667},
                    {CType(188743751, PjField), 668},
                    {CType(188743704, PjField), 669},
                    {CType(188743694, PjField), 670},
                    {CType(188743695, PjField), 671},
                    {CType(188743767, PjField), 672},
                    {CType(188743768, PjField), 673},
                    {CType(188743769, PjField), 674},
                    {CType(188743770, PjField), 675},
                    {CType(188743771, PjField), 676},
                    {CType(188743982, PjField), 677},
                    {CType(188743983, PjField), 678},
                    {CType(188743984, PjField), 679},
                    {CType(188743985, PjField), 680},
                    {CType(188743986, PjField), 681},
                    {CType(188743987, PjField), 682},
                    {CType(188743988, PjField), 683},
                    {CType(188743989, PjField), 684},
                    {CType(188743990, PjField), 685},
                    {CType(188743991, PjField), 686},
                    {CType(188743992, PjField), 687},
                    {CType(188743993, PjField), 688},
                    {CType(188743994, PjField), 689},
                    {CType(188743995, PjField), 690},
                    {CType(188743996, PjField), 691},
                    {CType(188743777, PjField), 692},
                    {CType(188744096, PjField), 693},
                    {CType(188744098, PjField), 694},
                    {CType(188744100, PjField), 695},
                    {CType(188744102, PjField), 696},
                    {CType(188744104, PjField), 697},
                    {CType(188744106, PjField), 698},
                    {CType(188744108, PjField), 699},
                    {CType(188744110, PjField), 700},
                    {CType(188744112, PjField), 701},
                    {CType(188744114, PjField), 702},
                    {CType(188743765, PjField), 703},
                    {CType(188743782, PjField), 704},
                    {CType(188743905, PjField), 705},
                    {CType(188743848, PjField), 706},
                    {CType(188743843, PjField), 707},
                    {CType(188743815, PjField), 708},
                    {CType(188743712, PjField), 709},
                    {CType(188743713, PjField), 710},
                    {CType(188744799, PjField), 711},
                    {CType(188744961, PjField), 712},
                    {CType(188743727, PjField), 713},
                    {CType(188744050, PjField), 714},
                    {CType(188744049, PjField), 715},
                    {CType(188743705, PjField), 716},
                    {CType(188743764, PjField), 717},
                    {CType(188744930, PjField), 718},
                    {CType(188743809, PjField), 719},
                    {CType(188743846, PjField), 720},
                    {CType(188743690, PjField), 721},
                    {CType(188743711, PjField), 722},
                    {CType(188743850, PjField), 723},
                    {CType(188743845, PjField), 724},
                    {CType(188743684, PjField), 725},
                    {CType(188744809, PjField), 726},
                    {CType(188744810, PjField), 727},
                    {CType(188744811, PjField), 728},
                    {CType(188744812, PjField), 729},
                    {CType(188744813, PjField), 730},
                    {CType(188744814, PjField), 731},
                    {CType(188744815, PjField), 732},
                    {CType(188744816, PjField), 733},
                    {CType(188744817, PjField), 734},
                    {CType(188744818, PjField), 735},
                    {CType(188744769, PjField), 736},
                    {CType(188744770, PjField), 737},
                    {CType(188744771, PjField), 738},
                    {CType(188744772, PjField), 739},
                    {CType(188744773, PjField), 740},
                    {CType(188744774, PjField), 741},
                    {CType(188744775, PjField), 742},
                    {CType(188744776, PjField), 743},
                    {CType(188744777, PjField), 744},
                    {CType(188744778, PjField), 745},
                    {CType(188744779, PjField), 746},
                    {CType(188744780, PjField), 747},
                    {CType(188744781, PjField), 748},
                    {CType(188744782, PjField), 749},
                    {CType(188744783, PjField), 750},
                    {CType(188744784, PjField), 751},
                    {CType(188744785, PjField), 752},
                    {CType(188744786, PjField), 753},
                    {CType(188744787, PjField), 754},
                    {CType(188744788, PjField), 755},
                    {CType(188744789, PjField), 756},
                    {CType(188744790, PjField), 757},
                    {CType(188744791, PjField), 758},
                    {CType(188744792, PjField), 759},
                    {CType(188744793, PjField), 760},
                    {CType(188744794, PjField), 761},
                    {CType(188744795, PjField), 762},
                    {CType(188744796, PjField), 763},
                    {CType(188744797, PjField), 764},
                    {CType(188744798, PjField), 765},
                    {CType(188743793, PjField), 766},
                    {CType(188743730, PjField), 767},
                    {CType(188743729, PjField), 768},
                    {CType(188744029, PjField), 769},
                    {CType(188744131, PjField), 770},
                    {CType(188743930, PjField), 771},
                    {CType(188743779, PjField), 772},
                    {CType(188743781, PjField), 773},
                    {CType(188743762, PjField), 774},
                    {CType(188744218, PjField), 775},
                    {CType(188743693, PjField), 776},
                    {CType(188744220, PjField), 777},
                    {CType(188745020, PjField), 778},
                    {CType(188745019, PjField), 779},
                    {CType(188745018, PjField), 780},
                    {CType(188743774, PjField), 781},
                    {CType(188743715, PjField), 782},
                    {CType(188743732, PjField), 783},
                    {CType(188743735, PjField), 784},
                    {CType(188743738, PjField), 785},
                    {CType(188743741, PjField), 786},
                    {CType(188743744, PjField), 787},
                    {CType(188743962, PjField), 788},
                    {CType(188743964, PjField), 789},
                    {CType(188743966, PjField), 790},
                    {CType(188743968, PjField), 791},
                    {CType(188743970, PjField), 792},
                    {CType(188744118, PjField), 793},
                    {CType(188744965, PjField), 794},
                    {CType(188743725, PjField), 795},
                    {CType(188744223, PjField), 796},
                    {CType(188744801, PjField), 797},
                    {CType(188744846, PjField), 798},
                    {CType(188743780, PjField), 799},
                    {CType(188743706, PjField), 800},
                    {CType(188743926, PjField), 801},
                    {CType(188743728, PjField), 802},
                    {CType(188743772, PjField), 803},
                    {CType(188744222, PjField), 804},
                    {CType(188743931, PjField), 805},
                    {CType(188743731, PjField), 806},
                    {CType(188743734, PjField), 807},
                    {CType(188743737, PjField), 808},
                    {CType(188743740, PjField), 809},
                    {CType(188743743, PjField), 810},
                    {CType(188743746, PjField), 811},
                    {CType(188743747, PjField), 812},
                    {CType(188743748, PjField), 813},
                    {CType(188743749, PjField), 814},
                    {CType(188743750, PjField), 815},
                    {CType(188743997, PjField), 816},
                    {CType(188743998, PjField), 817},
                    {CType(188743999, PjField), 818},
                    {CType(188744000, PjField), 819},
                    {CType(188744001, PjField), 820},
                    {CType(188744002, PjField), 821},
                    {CType(188744003, PjField), 822},
                    {CType(188744004, PjField), 823},
                    {CType(188744005, PjField), 824},
                    {CType(188744006, PjField), 825},
                    {CType(188744007, PjField), 826},
                    {CType(188744008, PjField), 827},
                    {CType(188744009, PjField), 828},
                    {CType(188744010, PjField), 829},
                    {CType(188744011, PjField), 830},
                    {CType(188744012, PjField), 831},
                    {CType(188744013, PjField), 832},
                    {CType(188744014, PjField), 833},
                    {CType(188744015, PjField), 834},
                    {CType(188744016, PjField), 835},
                    {CType(188743702, PjField), 836},
                    {CType(188743808, PjField), 837},
                    {CType(188743766, PjField), 838},
                    {CType(188743775, PjField), 839},
                    {CType(188743776, PjField), 840},
                    {CType(188743791, PjField), 841},
                    {CType(188744121, PjField), 842},
                    {CType(188743696, PjField), 843},
                    {CType(188744129, PjField), 844},
                    {CType(188744130, PjField), 845},
                    {CType(188744962, PjField), 846},
                    {CType(188743680, PjField), 847},
                    {CType(188743936, PjField), 848},
                    {CType(188743683, PjField), 849}
                    }
            End If
            ' Returns the cached table. Entries added by earlier callers are included.
            Return _sortMap
        End Get
    End Property

    ''' <summary>
    ''' Sets the identity and names, then derives both sort positions. The DataContractSerializer
    ''' does not run constructors when it deserializes, so a loaded instance keeps the stored SortID
    ''' and CustomSortID rather than values looked up from SortMap.
    ''' </summary>
    Public Sub New(fieldID As Long, fieldName As String, fieldDisplayName As String)
        ' Me. is required on these three lines. Visual Basic identifiers are case-insensitive, so
        ' the parameter fieldID hides the property FieldID, and without Me. the line would assign
        ' the parameter to itself, leaving the property unset.
        Me.FieldID = fieldID
        ' Stored without checks, so Nothing or an empty name is accepted. The SortMap lookup below
        ' uses only FieldID, so the name has no effect on either sort position.
        Me.FieldName = fieldName
        ' The caller's display text is kept as given until RefreshDisplayName overwrites it. It is
        ' not derived from FieldName at construction, so the two can differ until that refresh
        ' runs.
        Me.FieldDisplayName = fieldDisplayName
        ' CInt narrows the Long ID to Integer before the enum cast. An ID outside the Integer
        ' range throws OverflowException here instead of falling through to the Else branch.
        ' Reading SortMap here is also what builds the shared table on the first construction.
        If SortMap.ContainsKey(CType(CInt(Me.FieldID), PjField)) Then
            ' The UInt16 position widens to Long without loss. For example, a field listed third
            ' in the table gets SortID 3.
            Me.SortID = SortMap(CType(CInt(Me.FieldID), PjField))
        Else
            ' Unlisted fields fall back to their own ID as the sort position. Any unlisted ID
            ' above 849 therefore sorts after every listed field; an unlisted ID of 5000, for
            ' instance, gets SortID 5000.
            Me.SortID = Me.FieldID
        End If

        ' Must run after SortID is assigned so the user sort starts equal to the fixed one.
        ' Because _customSortID starts at 0, this raises a CustomSortID change notice during
        ' construction whenever SortID is nonzero, and raises none when SortID is 0.
        Me.CustomSortID = Me.SortID

    End Sub

    ''' <summary>
    ''' Rebuilds the display name from FieldName each call, so repeated refreshes do not stack text
    ''' onto the previous display name.
    ''' </summary>
    Public Sub RefreshDisplayName(projectApp As Microsoft.Office.Interop.MSProject.Application)
        ' The & operator treats Nothing as an empty string, so a Nothing FieldName or a Nothing
        ' result still yields a string rather than throwing. The result is FieldName followed
        ' directly by the returned text, with no separator added here.
        Me.FieldDisplayName = Me.FieldName & Common.GetFieldDisplayText(projectApp, Me.FieldID)
    End Sub
End Class
End Namespace
