/*
 * Builds an open-file dialog restricted to one extension.
 */
using Microsoft.Win32;

namespace ValraRen.Helpers;

public abstract class DialogGenerator
{
    public static OpenFileDialog GetOpenFileDialog(string extensao, string descricaoExtensao)
    {
        OpenFileDialog saveFileDialog = new OpenFileDialog();
        // Both "xlsx" and ".xlsx" become ".xlsx", giving the filter "Excel (.xlsx)|*.xlsx". An
        // empty extension makes Substring throw.
        var ext = extensao.Substring(0, 1) == "." ? extensao : "." + extensao;
        saveFileDialog.DefaultExt = ext;
        saveFileDialog.Filter = $"{descricaoExtensao} ({ext})|*{ext}";
        return saveFileDialog;
    }
}
