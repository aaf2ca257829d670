' Names the integer codes for settings and replies: volume levels, track output order, track
' indices, decode and secure states, card fields to output, and error codes.
Namespace Parameters

    Public Enum Volume
        Mute = 0
        Low = 1
        Medium = 2
        High = 3
    End Enum

    Public Enum OutputSequence
        TK1_TK2_TK3 = 0
        TK1_TK3_TK2 = 1
        TK2_TK1_TK3 = 2
        TK2_TK3_TK1 = 3
        TK3_TK1_TK2 = 4
        TK3_TK2_TK1 = 5
        Parsing_Output = &H10
    End Enum
    Public Enum TrackNumber
        NO_1 = 0
        NO_2 = 1
        NO_3 = 2
    End Enum
    Public Enum DecodeMode
        Disable = 0
        Required = 1
        Enable = 2
    End Enum

    Public Enum SecureState
        Logout = 0
        Login = 1
        Non_Secure = 2
    End Enum

    ''' <summary>
    ''' Track selectors pack two nibbles: the high one is the track (&amp;H10, &amp;H20, &amp;H30)
    ''' and the low one picks all (0), first part (1) or second part (2), so &amp;H32 means track 3,
    ''' second part.
    ''' </summary>
    Public Enum CardInformation
        Primary_Account_Number = 1
        Expiry_Date = 2
        Holder_Name = 3
        Output_All_TK1_Data = &H10
        Output_Only_1st_Part_Of_TK1 = &H11
        Output_Only_2nd_Part_Of_TK1 = &H12
        Output_All_TK2_Data = &H20
        Output_Only_1st_Part_Of_TK2 = &H21
        Output_Only_2nd_Part_Of_TK2 = &H22
        Output_All_TK3_Data = &H30
        Output_Only_1st_Part_Of_TK3 = &H31
        Output_Only_2nd_Part_Of_TK3 = &H32
    End Enum
    ''' <summary>
    ''' Every code is negative; -1 to -12 run consecutively, while the last three stand apart at
    ''' -257 to -259.
    ''' </summary>
    Public Enum ErrorCode
        Access_Level_Error = -1
        Package_Error = -2
        Password_Error = -3
        Illegal_Command = -4
        Illegal_Data = -5
        Register_Number_Is_Out_Of_Range = -6
        Record_Number_Is_Out_Of_Range = -7
        Checksum_Error = -8
        Record_Is_Not_Empty = -9
        System_Error = -10
        Illegal_Operate = -11
        Record_Write_Error = -12
        Timeout = -257
        Wrong_Parameter = -258
        Unknown_Error = -259
    End Enum

End Namespace
