/*
 * Serves as a base for view models, raising PropertyChanged so bindings refresh when a subclass
 * reports a changed property.
 */
using System.ComponentModel;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.Base
{
    public abstract class ViewModelBase : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
