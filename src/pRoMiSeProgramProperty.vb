Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace Global.pRoMiSeProgramProperty

    ''' <summary>
    ''' The ProgramProperty.ProgramTypeID of each program.
    ''' </summary>
    Public Enum ProgramTypeID As Integer
        FRONT_SALE_REALTIME = 1
    End Enum

    ''' <summary>
    ''' The ProgramProperty.KeyID of the product name setting (PropertyID 8).
    ''' </summary>
    Public Enum ProductNameSaleType As Integer
        SALE_REALTIME = 1
    End Enum

    ''' <summary>
    ''' The PromotionPriceGroup.TypeID of each kind of promotion.
    ''' </summary>
    Public Enum PromotionPriceType As Integer
        memberPrice = 1
        PricePromotion = 2
        SpecialPrice = 4
        Bundle = 5
        ComboPromotion = 6
    End Enum

    ''' <summary>
    ''' The VoucherDetail.RequireReferenceNo of each kind of voucher.
    ''' </summary>
    Public Enum ReferenceNoType As Integer
        IxlaZo = 2
    End Enum

    Public Class ProgramPropertyFunction

        ''' <summary>
        ''' The PropertyValue of the ProgramProperty row of the program type, key and property, or
        ''' defaultValue when there is none.
        ''' </summary>
        Public Shared Function GetProgramPropertyValueInDB(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal programTypeID As Integer, _
            ByVal keyID As Integer, ByVal propertyID As Integer, ByVal defaultValue As Integer) As Integer
            Using cmd As New MySqlCommand("Select PropertyValue From ProgramProperty Where ProgramTypeID = @ProgramTypeID AND KeyID = @KeyID AND PropertyID = @PropertyID", objCnn)
                cmd.Parameters.AddWithValue("@ProgramTypeID", programTypeID)
                cmd.Parameters.AddWithValue("@KeyID", keyID)
                cmd.Parameters.AddWithValue("@PropertyID", propertyID)
                Dim value As Object = cmd.ExecuteScalar()
                If value Is Nothing OrElse IsDBNull(value) Then Return defaultValue
                Return CInt(value)
            End Using
        End Function

    End Class

End Namespace
