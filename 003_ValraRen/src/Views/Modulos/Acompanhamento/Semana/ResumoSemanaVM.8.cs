using System.ComponentModel;

namespace ValraRen.Views.Modulos.Acompanhamento.Semana
{
    public partial class ResumoSemanaVM : INotifyPropertyChanged
    {
    }
}
