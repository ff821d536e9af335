/*
 * A tag-entry control that keeps its tags in an observable collection and edits that collection
 * from keystrokes in its text box. Enter, Return, Tab or Space turn the trimmed text into a new
 * tag, and Backspace on an empty box drops the last tag.
 */
using System.Collections.ObjectModel;
using System.Windows.Input;

namespace ValraRen.Views.Controls.TextboxTags
{
    /// <summary>
    /// Interação lógica para TextboxTags.xam
    /// </summary>
    public partial class TextboxTags
    {
        public ObservableCollection<Tag> Tags { get; set; } = new();


        public TextboxTags()
        {
            InitializeComponent();
        }

        private void TextBox_Loaded(object sender, System.Windows.RoutedEventArgs e)
        {
            // Each Loaded event of the text box appends these two tags.
            Tags.Add(new Tag("teste"));
            Tags.Add(new Tag("batata"));
        }

        private void RemoveUltimaTag()
        {
            if (Tags.Count > 0)
            {
                Tags.RemoveAt(Tags.Count - 1);
            }
        }

        private void AdicionaTag(string texto)
        {
            Tags.Add(new Tag(texto));
        }

        private void TextBox_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (sender is not System.Windows.Controls.TextBox textBox)
                return;
                
            string textoAtual = textBox.Text;

            switch (e.Key)
            {
                // This case matches only when the box is already empty, so Backspace still deletes
                // characters normally while any text remains.
                case Key.Back when string.IsNullOrEmpty(textoAtual):
                    RemoveUltimaTag();
                    textBox.Text = "";
                    break;
                case Key.Enter or Key.Return or Key.Tab or Key.Space:
                    // Whitespace-only text adds nothing; for example, "  foo " becomes the tag
                    // "foo" and the box is cleared.
                    if (!string.IsNullOrWhiteSpace(textoAtual))
                    {
                        AdicionaTag(textoAtual.Trim());
                        textBox.Text = "";
                    }
                    break;
            }
        }
    }
}
