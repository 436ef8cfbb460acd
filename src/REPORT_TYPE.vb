''' <summary>
''' Loại report
''' </summary>
Public Enum REPORT_TYPE
    ''' <summary>
    ''' Values start at 1, so the default 0 matches no member.
    ''' </summary>
    THEO_SUKIEN = 1
    THEO_PHONG = 2
    THEO_LOP = 3
    THEO_GIAOVIEN = 4
End Enum
