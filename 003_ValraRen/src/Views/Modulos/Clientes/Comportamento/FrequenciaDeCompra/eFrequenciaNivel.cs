/*
 * Six levels, with MuitoAlta as value 0 and thus the default, and NaoCalculada last at 5.
 */
namespace ValraRen.Views.Modulos.Clientes.Comportamento.FrequenciaDeCompra
{
    public enum eFrequenciaNivel
    {
        MuitoAlta, Alta, Media, Baixa, MuitoBaixa, NaoCalculada
    }
}
