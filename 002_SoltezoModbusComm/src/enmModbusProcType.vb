''' <summary>
''' MODBUS処理タイプ
''' </summary>
''' <remarks></remarks>
Friend Enum enmModbusProcType As Integer
    ''' <summary>
    ''' 1台読み出し
    ''' </summary>
    ''' <remarks></remarks>
    SingleStationRead

    ''' <summary>
    ''' 1台書込み
    ''' </summary>
    ''' <remarks></remarks>
    SingleStationWrite

    ''' <summary>
    ''' 波形トレース取得
    ''' </summary>
    ''' <remarks></remarks>
    TraceData

    ''' <summary>
    ''' 1台書込み(書込み結果比較なし)
    ''' </summary>
    ''' <remarks></remarks>
    SingleStationWrite_NoCompare
End Enum
