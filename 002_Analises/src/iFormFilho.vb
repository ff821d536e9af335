''' <summary>
''' Declares two parameterless subs, RedimensionaForm and IniciaTela, that every implementing class
''' must provide.
''' </summary>
Public Interface iFormFilho
    Sub RedimensionaForm()
    Sub IniciaTela()
End Interface
