' Builds lookup tables that map a service code string to a String array held in a shared field, in
' three variants. Each function creates a new Dictionary with the same 107 keys: "0" to "99" plus
' "A1", "A2", "A5", "A6", "AF", "2A" and "2B". Of these, 54 entries point to a shared array field
' and 53 are set to Nothing. The variants differ only in which fields fill those 54 entries: the
' base set, the base set with _201810 arrays for the four A keys, or the _201910 set throughout.
' The fields must already hold their arrays when a dictionary is built, because each entry copies
' the field's reference at that moment.
Partial Public Class Ver7平成30年4月度対応_サービスコード表
	''' <summary>
	''' Base arrays for keys "11" to "17". They are read by both 介護保険マスタDictionary and
	''' 介護保険マスタDictionary_2018年10月, so changing one changes what both return.
	''' </summary>
	Private Shared codeList11 As String()
	Private Shared codeList12 As String()
	Private Shared codeList13 As String()
	Private Shared codeList14 As String()
	Private Shared codeList15 As String()
	Private Shared codeList16 As String()
	Private Shared codeList17 As String()
	''' <summary>
	''' Arrays used only by 介護保険マスタDictionary_2019年10月, one per backed key. These Private ones are
	''' reachable only inside this class.
	''' </summary>
	Private Shared codeList11_201910 As String()
	Private Shared codeList12_201910 As String()
	Private Shared codeList13_201910 As String()
	Private Shared codeList14_201910 As String()
	Private Shared codeList15_201910 As String()
	Private Shared codeList16_201910 As String()
	Private Shared codeList17_201910 As String()
	Private Shared codeList21_201910 As String()
	Private Shared codeList22_201910 As String()
	Private Shared codeList23_201910 As String()
	Private Shared codeList24_201910 As String()
	Private Shared codeList25_201910 As String()
	Private Shared codeList26_201910 As String()
	Private Shared codeList27_201910 As String()
	Private Shared codeList28_201910 As String()
	Private Shared codeList2A_201910 As String()
	Private Shared codeList2B_201910 As String()
	Private Shared codeList31_201910 As String()
	Private Shared codeList32_201910 As String()
	Private Shared codeList33_201910 As String()
	Private Shared codeList34_201910 As String()
	Private Shared codeList35_201910 As String()
	Private Shared codeList36_201910 As String()
	Private Shared codeList37_201910 As String()
	Private Shared codeList38_201910 As String()
	Private Shared codeList39_201910 As String()
	Private Shared codeList43_201910 As String()
	Private Shared codeList46_201910 As String()
	Private Shared codeList51_201910 As String()
	Private Shared codeList52_201910 As String()
	Private Shared codeList54_201910 As String()
	Private Shared codeList55_201910 As String()
	Private Shared codeList59_201910 As String()
	Private Shared codeList62_201910 As String()
	Private Shared codeList63_201910 As String()
	Private Shared codeList64_201910 As String()
	Private Shared codeList66_201910 As String()
	Private Shared codeList67_201910 As String()
	Private Shared codeList68_201910 As String()
	Private Shared codeList69_201910 As String()
	Private Shared codeList71_201910 As String()
	Private Shared codeList72_201910 As String()
	Private Shared codeList73_201910 As String()
	Private Shared codeList74_201910 As String()
	Private Shared codeList75_201910 As String()
	Private Shared codeList76_201910 As String()
	Private Shared codeList77_201910 As String()
	Private Shared codeList78_201910 As String()
	Private Shared codeList79_201910 As String()
	''' <summary>
	''' The A-series and AF arrays for the 2019 table are Public Shared, so outside code can read or
	''' replace them. A replacement shows up only in dictionaries built after it, because earlier
	''' ones still hold the old reference.
	''' </summary>
	Public Shared codeListA1_201910 As String()
	Public Shared codeListA2_201910 As String()
	Public Shared codeListA5_201910 As String()
	Public Shared codeListA6_201910 As String()
	Public Shared codeListAF_201910 As String()
	''' <summary>
	''' Base arrays for the keys from "21" up, including "2A" and "2B", which the base and 2018
	''' tables share unchanged.
	''' </summary>
	Private Shared codeList21 As String()
	Private Shared codeList22 As String()
	Private Shared codeList23 As String()
	Private Shared codeList24 As String()
	Private Shared codeList25 As String()
	Private Shared codeList26 As String()
	Private Shared codeList27 As String()
	Private Shared codeList28 As String()
	Private Shared codeList2A As String()
	Private Shared codeList2B As String()
	Private Shared codeList31 As String()
	Private Shared codeList32 As String()
	Private Shared codeList33 As String()
	Private Shared codeList34 As String()
	Private Shared codeList35 As String()
	Private Shared codeList36 As String()
	Private Shared codeList37 As String()
	Private Shared codeList38 As String()
	Private Shared codeList39 As String()
	Private Shared codeList43 As String()
	Private Shared codeList46 As String()
	Private Shared codeList51 As String()
	Private Shared codeList52 As String()
	Private Shared codeList54 As String()
	Private Shared codeList55 As String()
	Private Shared codeList59 As String()
	Private Shared codeList62 As String()
	Private Shared codeList63 As String()
	Private Shared codeList64 As String()
	Private Shared codeList66 As String()
	Private Shared codeList67 As String()
	Private Shared codeList68 As String()
	Private Shared codeList69 As String()
	Private Shared codeList71 As String()
	Private Shared codeList72 As String()
	Private Shared codeList73 As String()
	Private Shared codeList74 As String()
	Private Shared codeList75 As String()
	Private Shared codeList76 As String()
	Private Shared codeList77 As String()
	Private Shared codeList78 As String()
	Private Shared codeList79 As String()
	''' <summary>
	''' Each A key has a base array and an _201810 array. The base one feeds 介護保険マスタDictionary and
	''' the _201810 one feeds 介護保険マスタDictionary_2018年10月. codeListAF has no _201810 partner, so both
	''' of those tables use it.
	''' </summary>
	Public Shared codeListA1 As String()
	Public Shared codeListA1_201810 As String()
	Public Shared codeListA2 As String()
	Public Shared codeListA2_201810 As String()
	Public Shared codeListA5 As String()
	Public Shared codeListA5_201810 As String()
	Public Shared codeListA6 As String()
	Public Shared codeListA6_201810 As String()
	Public Shared codeListAF As String()

	''' <summary>
	''' Returns a new table on each call, so a caller may add or remove entries without affecting
	''' other callers. Numeric keys are not zero-padded: looking up "01" throws KeyNotFoundException
	''' because the key is stored as "1".
	''' </summary>
	Public Shared Function 介護保険マスタDictionary() As Dictionary(Of String, String())
		Dim code2Name As New Dictionary(Of String, String())
		' Keys with no array are still added, with a Nothing value. ContainsKey and TryGetValue
		' therefore report them as present, so callers must test the value itself for Nothing. For
		' example, TryGetValue("40", v) returns True with v = Nothing.
		code2Name("0") = Nothing '無
		code2Name("1") = Nothing '無
		code2Name("2") = Nothing '無
		code2Name("3") = Nothing '無
		code2Name("4") = Nothing '無
		code2Name("5") = Nothing '無
		code2Name("6") = Nothing '無
		code2Name("7") = Nothing '無
		code2Name("8") = Nothing '無
		code2Name("9") = Nothing '無
		code2Name("10") = Nothing '無
		' The indexer setter adds the key or overwrites it. If a key were written twice, the later
		' value would win silently instead of throwing as Add would.
		code2Name("11") = codeList11
		code2Name("12") = codeList12
		code2Name("13") = codeList13
		code2Name("14") = codeList14
		code2Name("15") = codeList15
		code2Name("16") = codeList16
		code2Name("17") = codeList17
		code2Name("18") = Nothing '無
		code2Name("19") = Nothing '無
		code2Name("20") = Nothing '無
		code2Name("21") = codeList21
		code2Name("22") = codeList22
		code2Name("23") = codeList23
		code2Name("24") = codeList24
		code2Name("25") = codeList25
		code2Name("26") = codeList26
		code2Name("27") = codeList27
		code2Name("28") = codeList28
		code2Name("29") = Nothing '無
		code2Name("30") = Nothing '無
		code2Name("31") = codeList31
		code2Name("32") = codeList32
		code2Name("33") = codeList33
		code2Name("34") = codeList34
		code2Name("35") = codeList35
		code2Name("36") = codeList36
		code2Name("37") = codeList37
		code2Name("38") = codeList38
		code2Name("39") = codeList39
		code2Name("40") = Nothing '無
		code2Name("41") = Nothing '無
		code2Name("42") = Nothing '無
		code2Name("43") = codeList43
		code2Name("44") = Nothing '無
		code2Name("45") = Nothing '無
		code2Name("46") = codeList46
		code2Name("47") = Nothing '無
		code2Name("48") = Nothing '無
		code2Name("49") = Nothing '無
		code2Name("50") = Nothing '無
		code2Name("51") = codeList51
		code2Name("52") = codeList52
		code2Name("53") = Nothing '無
		code2Name("54") = codeList54
		code2Name("55") = codeList55
		code2Name("56") = Nothing '無
		code2Name("57") = Nothing '無
		code2Name("58") = Nothing '無
		code2Name("59") = codeList59
		code2Name("60") = Nothing '無
		code2Name("61") = Nothing '無
		code2Name("62") = codeList62
		code2Name("63") = codeList63
		code2Name("64") = codeList64
		code2Name("65") = Nothing '無
		code2Name("66") = codeList66
		code2Name("67") = codeList67
		code2Name("68") = codeList68
		code2Name("69") = codeList69
		code2Name("70") = Nothing '無
		code2Name("71") = codeList71
		code2Name("72") = codeList72
		code2Name("73") = codeList73
		code2Name("74") = codeList74
		code2Name("75") = codeList75
		code2Name("76") = codeList76
		code2Name("77") = codeList77
		code2Name("78") = codeList78
		code2Name("79") = codeList79
		code2Name("80") = Nothing '無
		code2Name("81") = Nothing '無
		code2Name("82") = Nothing '無
		code2Name("83") = Nothing '無
		code2Name("84") = Nothing '無
		code2Name("85") = Nothing '無
		code2Name("86") = Nothing '無
		code2Name("87") = Nothing '無
		code2Name("88") = Nothing '無
		code2Name("89") = Nothing '無
		code2Name("90") = Nothing '無
		code2Name("91") = Nothing '無
		code2Name("92") = Nothing '無
		code2Name("93") = Nothing '無
		code2Name("94") = Nothing '無
		code2Name("95") = Nothing '無
		code2Name("96") = Nothing '無
		code2Name("97") = Nothing '無
		code2Name("98") = Nothing '無
		code2Name("99") = Nothing
		' The default string comparer is case-sensitive, so "a1" is not found even though "A1" is.
		code2Name("A1") = codeListA1
		code2Name("A2") = codeListA2
		code2Name("A5") = codeListA5
		code2Name("A6") = codeListA6

		code2Name("AF") = codeListAF
		' "2A" and "2B" are written after the A keys. Insertion position has no effect on lookups,
		' so they behave like the other 2x codes.
		code2Name("2A") = codeList2A
		code2Name("2B") = codeList2B
		Return code2Name
	End Function

	''' <summary>
	''' Identical to 介護保険マスタDictionary except for the "A1", "A2", "A5" and "A6" entries, which take
	''' the _201810 arrays. Every numeric key and "AF", "2A" and "2B" get exactly the same field
	''' references as the base table.
	''' </summary>
	Public Shared Function 介護保険マスタDictionary_2018年10月() As Dictionary(Of String, String())
		Dim code2Name As New Dictionary(Of String, String())
		code2Name("0") = Nothing '無
		code2Name("1") = Nothing '無
		code2Name("2") = Nothing '無
		code2Name("3") = Nothing '無
		code2Name("4") = Nothing '無
		code2Name("5") = Nothing '無
		code2Name("6") = Nothing '無
		code2Name("7") = Nothing '無
		code2Name("8") = Nothing '無
		code2Name("9") = Nothing '無
		code2Name("10") = Nothing '無
		code2Name("11") = codeList11
		code2Name("12") = codeList12
		code2Name("13") = codeList13
		code2Name("14") = codeList14
		code2Name("15") = codeList15
		code2Name("16") = codeList16
		code2Name("17") = codeList17
		code2Name("18") = Nothing '無
		code2Name("19") = Nothing '無
		code2Name("20") = Nothing '無
		code2Name("21") = codeList21
		code2Name("22") = codeList22
		code2Name("23") = codeList23
		code2Name("24") = codeList24
		code2Name("25") = codeList25
		code2Name("26") = codeList26
		code2Name("27") = codeList27
		code2Name("28") = codeList28
		code2Name("29") = Nothing '無
		code2Name("30") = Nothing '無
		code2Name("31") = codeList31
		code2Name("32") = codeList32
		code2Name("33") = codeList33
		code2Name("34") = codeList34
		code2Name("35") = codeList35
		code2Name("36") = codeList36
		code2Name("37") = codeList37
		code2Name("38") = codeList38
		code2Name("39") = codeList39
		code2Name("40") = Nothing '無
		code2Name("41") = Nothing '無
		code2Name("42") = Nothing '無
		code2Name("43") = codeList43
		code2Name("44") = Nothing '無
		code2Name("45") = Nothing '無
		code2Name("46") = codeList46
		code2Name("47") = Nothing '無
		code2Name("48") = Nothing '無
		code2Name("49") = Nothing '無
		code2Name("50") = Nothing '無
		code2Name("51") = codeList51
		code2Name("52") = codeList52
		code2Name("53") = Nothing '無
		code2Name("54") = codeList54
		code2Name("55") = codeList55
		code2Name("56") = Nothing '無
		code2Name("57") = Nothing '無
		code2Name("58") = Nothing '無
		code2Name("59") = codeList59
		code2Name("60") = Nothing '無
		code2Name("61") = Nothing '無
		code2Name("62") = codeList62
		code2Name("63") = codeList63
		code2Name("64") = codeList64
		code2Name("65") = Nothing '無
		code2Name("66") = codeList66
		code2Name("67") = codeList67
		code2Name("68") = codeList68
		code2Name("69") = codeList69
		code2Name("70") = Nothing '無
		code2Name("71") = codeList71
		code2Name("72") = codeList72
		code2Name("73") = codeList73
		code2Name("74") = codeList74
		code2Name("75") = codeList75
		code2Name("76") = codeList76
		code2Name("77") = codeList77
		code2Name("78") = codeList78
		code2Name("79") = codeList79
		code2Name("80") = Nothing '無
		code2Name("81") = Nothing '無
		code2Name("82") = Nothing '無
		code2Name("83") = Nothing '無
		code2Name("84") = Nothing '無
		code2Name("85") = Nothing '無
		code2Name("86") = Nothing '無
		code2Name("87") = Nothing '無
		code2Name("88") = Nothing '無
		code2Name("89") = Nothing '無
		code2Name("90") = Nothing '無
		code2Name("91") = Nothing '無
		code2Name("92") = Nothing '無
		code2Name("93") = Nothing '無
		code2Name("94") = Nothing '無
		code2Name("95") = Nothing '無
		code2Name("96") = Nothing '無
		code2Name("97") = Nothing '無
		code2Name("98") = Nothing '無
		code2Name("99") = Nothing
		' These four lines are the only difference from the base table. If a _201810 field is
		' Nothing, its key resolves to Nothing here while the base table may still hold an array.
		code2Name("A1") = codeListA1_201810
		code2Name("A2") = codeListA2_201810
		code2Name("A5") = codeListA5_201810
		code2Name("A6") = codeListA6_201810

		' These three entries share their arrays with the base table, so editing an element of
		' codeListAF, codeList2A or codeList2B is visible through both tables.
		code2Name("AF") = codeListAF
		code2Name("2A") = codeList2A
		code2Name("2B") = codeList2B
		Return code2Name
	End Function

	''' <summary>
	''' Ver7-011に２枚の資料があり、2019年10月からの情報もあったため、2019年10月からのコード用
	''' V7-11_「別添３（1） 指定サービスコード一覧_10.1~.xlsx」 
	''' の１が２０１８年１０月のコード、２が２０１９年１０月のコード
	''' </summary>
	Public Shared Function 介護保険マスタDictionary_2019年10月() As Dictionary(Of String, String())
		' Same 107 keys, and the same 53 of them set to Nothing, as the other two tables. Every
		' backed entry instead takes its _201910 field, including "AF", "2A" and "2B", so this
		' table shares no array references with the other two.
		Dim code2Name As New Dictionary(Of String, String())
		code2Name("0") = Nothing '無
		code2Name("1") = Nothing '無
		code2Name("2") = Nothing '無
		code2Name("3") = Nothing '無
		code2Name("4") = Nothing '無
		code2Name("5") = Nothing '無
		code2Name("6") = Nothing '無
		code2Name("7") = Nothing '無
		code2Name("8") = Nothing '無
		code2Name("9") = Nothing '無
		code2Name("10") = Nothing '無
		' Example: 介護保険マスタDictionary_2019年10月()("11") returns whatever codeList11_201910 holds at
		' the time of the call, while 介護保険マスタDictionary()("11") returns codeList11.
		code2Name("11") = codeList11_201910
		code2Name("12") = codeList12_201910
		code2Name("13") = codeList13_201910
		code2Name("14") = codeList14_201910
		code2Name("15") = codeList15_201910
		code2Name("16") = codeList16_201910
		code2Name("17") = codeList17_201910
		code2Name("18") = Nothing '無
		code2Name("19") = Nothing '無
		code2Name("20") = Nothing '無
		code2Name("21") = codeList21_201910
		code2Name("22") = codeList22_201910
		code2Name("23") = codeList23_201910
		code2Name("24") = codeList24_201910
		code2Name("25") = codeList25_201910
		code2Name("26") = codeList26_201910
		code2Name("27") = codeList27_201910
		code2Name("28") = codeList28_201910
		code2Name("29") = Nothing '無
		code2Name("30") = Nothing '無
		code2Name("31") = codeList31_201910
		code2Name("32") = codeList32_201910
		code2Name("33") = codeList33_201910
		code2Name("34") = codeList34_201910
		code2Name("35") = codeList35_201910
		code2Name("36") = codeList36_201910
		code2Name("37") = codeList37_201910
		code2Name("38") = codeList38_201910
		code2Name("39") = codeList39_201910
		code2Name("40") = Nothing '無
		code2Name("41") = Nothing '無
		code2Name("42") = Nothing '無
		code2Name("43") = codeList43_201910
		code2Name("44") = Nothing '無
		code2Name("45") = Nothing '無
		code2Name("46") = codeList46_201910
		code2Name("47") = Nothing '無
		code2Name("48") = Nothing '無
		code2Name("49") = Nothing '無
		code2Name("50") = Nothing '無
		code2Name("51") = codeList51_201910
		code2Name("52") = codeList52_201910
		code2Name("53") = Nothing '無
		code2Name("54") = codeList54_201910
		code2Name("55") = codeList55_201910
		code2Name("56") = Nothing '無
		code2Name("57") = Nothing '無
		code2Name("58") = Nothing '無
		code2Name("59") = codeList59_201910
		code2Name("60") = Nothing '無
		code2Name("61") = Nothing '無
		code2Name("62") = codeList62_201910
		code2Name("63") = codeList63_201910
		code2Name("64") = codeList64_201910
		code2Name("65") = Nothing '無
		code2Name("66") = codeList66_201910
		code2Name("67") = codeList67_201910
		code2Name("68") = codeList68_201910
		code2Name("69") = codeList69_201910
		code2Name("70") = Nothing '無
		code2Name("71") = codeList71_201910
		code2Name("72") = codeList72_201910
		code2Name("73") = codeList73_201910
		code2Name("74") = codeList74_201910
		code2Name("75") = codeList75_201910
		code2Name("76") = codeList76_201910
		code2Name("77") = codeList77_201910
		code2Name("78") = codeList78_201910
		code2Name("79") = codeList79_201910
		code2Name("80") = Nothing '無
		code2Name("81") = Nothing '無
		code2Name("82") = Nothing '無
		code2Name("83") = Nothing '無
		code2Name("84") = Nothing '無
		code2Name("85") = Nothing '無
		code2Name("86") = Nothing '無
		code2Name("87") = Nothing '無
		code2Name("88") = Nothing '無
		code2Name("89") = Nothing '無
		code2Name("90") = Nothing '無
		code2Name("91") = Nothing '無
		code2Name("92") = Nothing '無
		code2Name("93") = Nothing '無
		code2Name("94") = Nothing '無
		code2Name("95") = Nothing '無
		code2Name("96") = Nothing '無
		code2Name("97") = Nothing '無
		code2Name("98") = Nothing '無
		code2Name("99") = Nothing
		' These four A-series fields are Public, so outside code that reassigns them changes what
		' later calls place under these keys.
		code2Name("A1") = codeListA1_201910
		code2Name("A2") = codeListA2_201910
		code2Name("A5") = codeListA5_201910
		code2Name("A6") = codeListA6_201910

		' Unlike the 2018 table, AF, 2A and 2B also switch to their _201910 arrays here.
		code2Name("AF") = codeListAF_201910
		code2Name("2A") = codeList2A_201910
		code2Name("2B") = codeList2B_201910
		Return code2Name
	End Function
End Class
