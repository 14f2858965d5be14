''' <summary>
''' Data holder for one tangent or curve of the track. It has no constructor, checks or logic,
''' so keeping the fields consistent is up to the code that fills them.
''' </summary>
Public Class ViaPermanente
    'CAMPOS
    Public tipoElemento As String          'tipo valor tangente,            
    ''' <summary>
    ''' Every Double starts at 0, so a field that was never set reads as 0 rather than as
    ''' missing.
    ''' </summary>
    Public estaca As Double                'estaca para calcular o ponto da super 
    Public d As Double                     'deflexão 
    Public azimuteT As Double              'azimute da tangente
    'Ponto de mudanca da transicao de rampa
    Public estacaInicial As Double         'estaca inicial tangente ou curva qualquer 
    Public estacaFinal As Double           'estaca final tangente ou curva qualquer 
    'CAMPOS
    Public tipo As String                  'campo tabela - curva simples - espiral - espiral com tangencia         
    Public lc As Double                    'comprimento da circular 
    Public lx As Double                    'comprimento do x 
    Public yc As Double                    'deslocamento interno
    Public p As Double                     'deslocamento 
    Public a As Double                     'angulo eixo
    Public azimuteInicial As Double        'azimute inicial 
    Public azimuteFinal As Double          'azimute final
    Public sc As Double                    'comprimento da espiral 
    Public lr As Double                    'tangente longa 
    Public s As Double                     'tangente corta
    Public r As Double                     'raio 
    Public dc As Double                    'sobrelargura 
    Public tc As Double                    'tangente maxima 
    Public ac As Double                    'angulo circular 
    'Todos os norte inicial e final de um ponto
    Public norteInicial As Double          'norte inicial da tangente = norte final tangente anterior 
    Public norteFinal As Double            'norte final da tangete = norte inicial da proxima tangente
    'Todos os este inicial e final de um ponto
    Public esteInicial As Double           'este inicial da tangente = este final da tangente anterior 
    Public esteFinal As Double             'este final da tangente = este inicial da proxima tangente 
    'calculas as coordenadas do centro da circular - circular 
    'calcula as coordenadas inicial e finais das espirais . . . 
    'coordenada do norte inicial da circular
    Public circInicialNorteInicial As Double
    'coordenada do norte final do circular
    Public circInicialNorteFinal As Double
    'coordenada do este inicial da circular
    Public circInicialEsteInicial As Double
    'coordenada do este final do circular
    Public circInicialEsteFinal As Double
    'coordenada do norte inicial da circular
    Public circFinalNorteInicial As Double
    'coordenada do norte final do circular
    Public circFinalNorteFinal As Double
    'coordenada do este inicial da circular
    Public circFinalEsteInicial As Double
    'coordenada do este final do circular
    Public circFinalEsteFinal As Double
    'norte e este do centro da curva 
    Public centroEspiralNorte As Double
    Public centroEspiralEste As Double
End Class
