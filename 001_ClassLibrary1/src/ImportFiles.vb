''' <summary>
''' The XML files that UppdatePDA writes from the device's imp* tables: each holds a list of the
''' rows that were read, one item a row.
''' </summary>
Public Class Kalvningar
    ''' <summary>
    ''' Set at construction, so a file with no rows still deserializes to an empty list; the test
    ''' that reads impink.xml relies on this.
    ''' </summary>
    Public KalvLista As New List(Of Kalv)
End Class

''' <summary>
''' One impkalvn row. The test inserts its nine columns in this field order and reads each value
''' back unchanged, with the date at midnight.
''' </summary>
Public Class Kalv
    Public mSeId As String
    Public DaKalvda As Date
    Public kIdKoen As Integer
    Public kIdOnr As Integer
    Public kIdLopnr As Integer
    Public kdfloss As Integer
    Public kdanv As Integer
    Public Namn As String
    Public kdras As Integer
End Class

Public Class Inkop
    Public Inkopta As New List(Of InKo)
End Class

Public Class InKo
    Public SeId As String
    Public DaInkop As Date
    Public DaFoed As Date
    Public IdKoen As Integer
    Public IdLopnr As Integer
    Public IdKsiffra As Integer
    Public kdras As Integer
    Public Namn As String
    Public laktnr As Integer
    Public Seljare As Integer
End Class

Public Class Utgang
    Public Utgangna As New List(Of UtKo)
End Class

Public Class UtKo
    Public SeId As String
    Public DaHaend As Date
    Public KdHaendTyp As Integer
    Public KdUtg As Integer
    Public KdB1 As Integer
    ''' <summary>
    ''' A NULL in the device column comes back as 0 here, as the imputg test shows.
    ''' </summary>
    Public KdB2 As Integer
    Public Mottagare As Integer
End Class

Public Class InsBet
    Public Seminerade As New List(Of InsKo)
End Class

Public Class InsKo
    Public SeId As String
    Public DaHaend As Date
    Public KdHaendTyp As Integer
    ''' <summary>
    ''' Built from two device columns joined by a hyphen, so 'NRF' and '12' give "NRF-12". For that
    ''' reason the impinsbet row has one more value than this class has fields.
    ''' </summary>
    Public BullSemId As String
    Public BullDFOPNr As Integer
    Public BullSeId As String
    Public BullKdRas As Integer
    Public BullStambNr As Integer
    Public DaBetPStart As Date
    ''' <summary>
    ''' The test stores 2004-12-31 in this column and expects Date.MinValue back.
    ''' </summary>
    Public DaBetPSlut As Date
    Public KdBrunst As Integer
    Public KdFirstDate As Integer
    Public KdDrStat As Integer
    Public Tjm As Integer
End Class

Public Class SInSjk
    Public Sinlagda As New List(Of SinKo)
End Class

''' <summary>
''' A row whose KdHaendTyp is NULL is left out of impsinsj.xml and adds FEL to the report, while the
''' other rows are still written.
''' </summary>
Public Class SinKo
    Public SeId As String
    Public DaHaend As Date
    Public KdHaendTyp As Integer
    Public KdDiagn As Integer
End Class

Public Class MeasuredCows
    Public BromfKor As New List(Of BromfKo)
End Class

Public Class BromfKo
    Public SeId As String
    Public DaHaend As Date
    Public KdBromf As Integer
    Public Vibromf As Integer
End Class

Public Class TreatedCows
    Public BehandlKor As New List(Of BehandlKo)
End Class

Public Class BehandlKo
    Public SeId As String
    Public DaHaend As Date
    Public DiagKod As String
    Public Lakkod As String
    Public KarKott As Integer
    Public KarMlk As Integer
    Public AnBeDag As Integer
    Public SiKarDag As Date
    Public FoKarDag As Date
    Public BeVet As String
    Public BeBehPers As String
    Public IdDos As String
End Class
