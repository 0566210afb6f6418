''' <summary>
''' Vista de cámara al mirar hacia el lado indicado.
''' </summary>
Public Enum LadoVista
    ''' <summary>Vista Superior: mirando hacia abajo (-Z).</summary>
    Superior

    ''' <summary>Vista Inferior: mirando hacia arriba (+Z).</summary>
    Inferior

    ''' <summary>Vista Norte: mirando hacia el Norte (-Y).</summary>
    Norte

    ''' <summary>Vista Sur: mirando hacia el Sur (+Y).</summary>
    Sur

    ''' <summary>Vista Este: mirando hacia el Este (-X).</summary>
    Este

    ''' <summary>Vista Oeste: mirando hacia el Oeste (+X).</summary>
    Oeste

    ''' <summary>Vista Libre: orientación arbitraria.</summary>
    Libre
End Enum
