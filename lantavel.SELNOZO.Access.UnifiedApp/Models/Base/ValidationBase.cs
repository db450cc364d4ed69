namespace lantavel.SELNOZO.Access.UnifiedApp.Models.Base
{
    /// <summary>
    /// Base of the models validated through data annotations; the validation itself runs in the
    /// model (Validator), this base gives it the change notification.
    /// </summary>
    public abstract class ValidationBase : BindableBase
    {
    }
}
