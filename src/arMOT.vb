' Placeholder firmware image: the real one is not available. A few S-records
' on three 1 KB pages between &H80000 and &HFEBFF stand in for it.
Module MotImage
    ' Motorola S-records, one record a line.
    Public arMOT() As String = {
        "S00E0000706C616365686F6C6465726E",
        "S214080000000102030405060708090A0B0C0D0E0F6B",
        "S214080010101112131415161718191A1B1C1D1E1F5B",
        "S21409A3F85A5A5A5A5A5A5A5AA5A5A5A5A5A5A5A54F",
        "S804080000F3"
    }
End Module
