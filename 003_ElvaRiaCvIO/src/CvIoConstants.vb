''' -----------------------------------------------------------------------------
''' Project	 : ElvaRia.CvIO
''' Class	 : CvIoConstants
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' List all the constant used within the CvIO package.
''' </summary>
''' <remarks>
''' </remarks>
''' <history>
''' 	[administrator]	4/29/2005	Created
''' </history>
''' -----------------------------------------------------------------------------
Friend Class CvIoConstants

#Region " System Constants"

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Constant specifying the size of the clk file meta data.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[administrator]	4/29/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Friend Const CLK_META_DATA_SIZE As Double = 1048576

#End Region

End Class 'END CLASS DEFINITION CvIoConstants
