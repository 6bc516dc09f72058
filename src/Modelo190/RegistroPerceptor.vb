' Holds the field values of one perceptor record for model 190 as auto-implemented properties,
' with no methods or validation. Each monetary item appears both as a Double and as a pair of
' strings for its integer and decimal parts, and the class never derives one from the other. Most
' string fields start empty, while a few start with fixed defaults or padded filler.
Namespace norbeno.Modelo190
Public Class RegistroPerceptor
    ''' <summary>
    ''' Unlike the other string properties, this has no initializer, so it is Nothing until a caller
    ''' assigns it.
    ''' </summary>
    Public Property TipoRegistro As String
    Public Property ModeloDeclaracion As String = "190"
    Public Property Ejercicio As String = ""
    Public Property NifDeclarante As String = ""
    Public Property NifPerceptor As String = ""
    Public Property NifRepresentateLegal As String = ""
    Public Property ApeNombreRsoPerceptor As String = ""
    Public Property CodigoProvincial As String = "41"
    Public Property ClavePercepcion As String = ""

    Public Property SubClave As String = ""
    Public Property PerDineNoIncaLabSigno As String = ""
    ''' <summary>
    ''' The Double and its ParEnt/ParDec strings are independent properties: setting this amount
    ''' leaves the two strings empty until they are assigned separately.
    ''' </summary>
    Public Property PerDineNoIncaLabPerint As Double = 0
    Public Property PerDineNoIncaLabPerintParEnt As String = ""
    Public Property PerDineNoIncaLabPerintParDec As String = ""
    Public Property PerDineNoIncaLabRetPra As Double = 0
    Public Property PerDineNoIncaLabRetPraParEnt As String = ""
    Public Property PerDineNoIncaLabRetPraParDec As String = ""

    Public Property PerEspNoIncaLabSigno As String = ""
    Public Property PerEspNoIncaLabPerint As Double = 0
    Public Property PerEspNoIncaLabPerintParEnt As String = ""
    Public Property PerEspNoIncaLabPerintParDec As String = ""
    ''' <summary>
    ''' The payment-in-kind groups carry a third amount (RetRep) with its own integer/decimal pair,
    ''' which the cash groups above do not have.
    ''' </summary>
    Public Property PerEspNoIncaLabRetPra As Double = 0
    Public Property PerEspNoIncaLabRetPraParEnt As String = ""
    Public Property PerEspNoIncaLabRetPraParDec As String = ""
    Public Property PerEspNoIncaLabRetRep As Double = 0
    Public Property PerEspNoIncaLabRetRepParEnt As String = ""
    Public Property PerEspNoIncaLabRetRepParDec As String = ""

    ''' <summary>
    ''' Defaults to four zero characters rather than an empty string, unlike Ejercicio.
    ''' </summary>
    Public Property EjercicioDevengo As String = "0000"
    Public Property CeutaOMelilla As String = ""
    Public Property AñoNacimiento As String = ""
    Public Property SituacionFamilia As String = ""
    Public Property NifConyuge As String = ""
    Public Property Discapacidad As String = ""
    Public Property ContratoRelacion As String = ""
    Public Property Guion As String = ""
    Public Property MovilidadGeografica As String = ""
    Public Property ReduccionesAplicable As String = ""
    ''' <summary>
    ''' Follows the same pattern as the perception amounts: the Ent and Dec strings are not filled
    ''' from this Double by the class.
    ''' </summary>
    Public Property GastosDeducibles As Double = 0
    Public Property GastosDeduciblesEnt As String = ""
    Public Property GastosDeduciblesDec As String = ""
    Public Property PensionCompensatoria As Double = 0
    Public Property PensionCompensatoriaEnt As String = ""
    Public Property PensionCompensatoriaDec As String = ""
    Public Property AnualidadporAlimentos As Double = 0
    Public Property AnualidadporAlimentosEnt As String = ""
    Public Property AnualidadporAlimentosDec As String = ""
    Public Property HijosyOtrosDecendientes As String = ""
    Public Property HijosyOtrosDecendientesConDiscapacidad As String = ""
    Public Property Ascendientes As String = ""
    Public Property AscendientesConDiscapacidad As String = ""
    Public Property Com3PrimerosHijos As String = ""
    Public Property ComuPresVivHab As String = ""
    Public Property PerDineDerIncaLabSigno As String = ""
    Public Property PerDineIncaLabPerint As Double = 0
    Public Property PerDineIncaLabPerintParEnt As String = ""
    Public Property PerDineIncaLabPerintParDec As String = ""
    Public Property PerDineIncaLabRetPra As Double = 0
    Public Property PerDineIncaLabRetPraParEnt As String = ""
    Public Property PerDineIncaLabRetPraParDec As String = ""
    Public Property PerEspDerIncaLabSigno As String = ""
    Public Property PerEspIncaLabPerint As Double = 0
    Public Property PerEspIncaLabPerintParEnt As String = ""
    Public Property PerEspIncaLabPerintParDec As String = ""
    Public Property PerEspIncaLabRetPra As Double = 0
    Public Property PerEspIncaLabRetPraParEnt As String = ""
    Public Property PerEspIncaLabRetPraParDec As String = ""
    Public Property PerEspIncaLabRetRep As Double = 0
    Public Property PerEspIncaLabRetRepParEnt As String = ""
    Public Property PerEspIncaLabRetRepParDec As String = ""
    Public Property PerTitularConvivencia As String = "0"
    ''' <summary>
    ''' PadRight pads the single "0" out to exactly 66 characters, so the default is a string of 66
    ''' zeros.
    ''' </summary>
    Public Property RetEIngrEstEnDipuForPaisVascoYNavarra As String = "0".PadRight(66, "0"c)
    ''' <summary>
    ''' These totals are plain properties, not sums computed from the individual amounts, so they
    ''' stay 0 unless assigned.
    ''' </summary>
    Public Property TotalPercepcionesIntegras As Double = 0
    Public Property TotalRetencionesIntegras As Double = 0
    ''' <summary>
    ''' Padding a single space to length 112 gives a default of 112 spaces, so the field has a fixed
    ''' length without being set.
    ''' </summary>
    Public Property Blancos As String = " ".PadRight(112, " "c)


End Class
End Namespace
