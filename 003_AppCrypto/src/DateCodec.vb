Friend Module DateCodec

    ''' <summary>
    ''' A licence date in two bytes: bits 15-9 the year as an offset from 2000, bits 8-5 the month,
    ''' bits 4-0 the day. A packed value of 0 holds no date.
    ''' </summary>
    Friend Structure PackedDate
        Friend Year As Integer
        Friend Month As Integer
        Friend Day As Integer

        Friend Property Ymd() As UShort
            Get
                Return CUShort(((Year - 2000) << 9) Or (Month << 5) Or Day)
            End Get
            Set(ByVal value As UShort)
                Year = 2000 + (value >> 9)
                Month = (value >> 5) And &HF
                Day = value And &H1F
            End Set
        End Property
    End Structure

End Module
