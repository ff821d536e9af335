/*
 * Holds the single editable text value of one tag.
 */
namespace ValraRen.Views.Controls.TextboxTags;

public class Tag
{
    public Tag(string texto)
    {
        Texto = texto;
    }

    public string Texto { set; get; }
}
