// Stand-in for the ChartDirector chart library (not served by any registry; a renderer is not
// rebuilt). It holds only the members 002_Analises calls. The chart calls are accepted and kept
// quiet; makeChart writes a blank white PNG of the chart's size, and WinChartViewer shows it.
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Windows.Forms;

namespace ChartDirector
{
    public class Chart
    {
        public const int Side = 3;
        public const int Transparent = unchecked((int)0xFF000000);
        public const int DataColor = 0x0008;
        public const int SameAsMainColor = unchecked((int)0xFFFF0007);
        public const int CircleLayout = 0;
        public const int Left = 4;

        public static void setLicenseCode(string code) { }
        /// <summary>
        /// This stub returns 0, whereas ChartDirector returns a lighting effect value meant for
        /// setBorderColor.
        /// </summary>
        public static int barLighting(double startBrightness, double endBrightness) { return 0; }
    }

    public class TextBox
    {
        public void setMargin2(int left, int right, int top, int bottom) { }
        public void setFontAngle(double angle) { }
        /// <summary>
        /// This stub always returns 0, while ChartDirector gives the box's height in pixels.
        /// </summary>
        public int getHeight() { return 0; }
    }

    public class LegendBox : TextBox
    {
        public void setBackground(int color) { }
        public void setBackground(int color, int edgeColor) { }
        public void setWidth(int width) { }
        public void setText(string text) { }
        public void setRoundedCorners() { }
        public void setMargin(int margin) { }
        public void setKeySpacing(int keySpacing, int lineSpacing) { }
        public void setKeyBorder(int edgeColor) { }
        public void setAlignment(int alignment) { }
    }

    public class Layer
    {
        public void addDataSet(double[] data, int color, string name) { }
        public void setBorderColor(int color) { }
        public void setBorderColor(int color, int effect) { }
    }

    public class BarLayer : Layer
    {
        public void setBarGap(double barGap) { }
        public void setBarGap(double barGap, double subBarGap) { }
    }

    public class LineLayer : Layer
    {
        public void setLineWidth(int width) { }
    }

    public class Axis
    {
        public void setLabels(string[] labels) { }
        public TextBox setLabelStyle(string font, double fontSize) { return new TextBox(); }
        public void setTickOffset(double offset) { }
        public void setWidth(int width) { }
        public void setLabelStep(int step) { }
        public void setColors(int axisColor) { }
        public void setTickColor(int color) { }
    }

    public class BaseChart
    {
        private readonly int largura, altura;

        public BaseChart(int width, int height)
        {
            largura = Math.Max(1, width);
            altura = Math.Max(1, height);
        }

        public int getWidth() { return largura; }
        public int getHeight() { return altura; }
        public TextBox addTitle(string text, string font, double fontSize) { return new TextBox(); }
        public LegendBox addLegend(int x, int y, bool vertical, string font, double fontSize) { return new LegendBox(); }
        public void setNumberFormat(char thousandSeparator, char decimalPointChar) { }
        public void setRoundedFrame() { }
        public void setRoundedFrame(int extColor, int r1, int r2, int r3, int r4) { }
        public void setBackground(int color) { }
        /// <summary>
        /// This stub returns startColor as a solid color, where ChartDirector returns a gradient
        /// color running from startColor to endColor.
        /// </summary>
        public int linearGradientColor(int startX, int startY, int endX, int endY, int startColor, int endColor) { return startColor; }
        public void addLine(int x1, int y1, int x2, int y2, int color) { }
        public void setColors2(int paletteEntry, int[] colors) { }
        /// <summary>
        /// This stub returns an empty string, where ChartDirector returns HTML area tags for the
        /// chart's hot spots.
        /// </summary>
        public string getHTMLImageMap(string url, string queryFormat, string extraAttr) { return ""; }

        /// <summary>The blank image of the chart's size.</summary>
        public Bitmap makeImage()
        {
            var imagem = new Bitmap(largura, altura);
            using (var g = Graphics.FromImage(imagem)) g.Clear(Color.White);
            return imagem;
        }

        /// <summary>Writes the blank image as PNG; backslash paths are taken as folder separators.</summary>
        public bool makeChart(string path)
        {
            path = path.Replace('\\', Path.DirectorySeparatorChar);
            // This stub always writes PNG whatever the extension, while ChartDirector picks the
            // image format from the file extension.
            using (var imagem = makeImage()) imagem.Save(path, ImageFormat.Png);
            return true;
        }
    }

    public class XYChart : BaseChart
    {
        public XYChart(int width, int height) : base(width, height) { }

        public void setPlotArea(int x, int y, int width, int height) { }
        public void setPlotArea(int x, int y, int width, int height, int bgColor, int altBgColor, int edgeColor, int hGridColor, int vGridColor) { }
        public void setPlotArea(int x, int y, int width, int height, int bgColor, int altBgColor, int edgeColor, int hGridColor) { }
        public Axis xAxis() { return eixoX; }
        public Axis yAxis() { return eixoY; }
        public Axis yAxis2() { return eixoY2; }
        public BarLayer addBarLayer2(int dataCombineMethod, int depth) { return new BarLayer(); }
        public BarLayer addBarLayer3(double[] data, int[] colors) { return new BarLayer(); }
        public LineLayer addLineLayer2() { return new LineLayer(); }
        public void swapXY() { }
        public void syncYAxis() { }
        public void packPlotArea(int leftX, int topY, int rightX, int bottomY) { }

        private readonly Axis eixoX = new Axis(), eixoY = new Axis(), eixoY2 = new Axis();
    }

    public class PieChart : BaseChart
    {
        public PieChart(int width, int height) : base(width, height) { }

        public void setPieSize(int x, int y, int r) { }
        public void setData(double[] data, string[] labels) { }
        public void set3D2(double[] depths) { }
        public void setStartAngle(double startAngle) { }
        public void setSectorStyle(int shadingMethod) { }
        public void setLabelLayout(int layoutMethod, int pos) { }
        public void setLabelFormat(string formatString) { }
    }

    /// <summary>Windows Forms control that shows a chart's (blank) image.</summary>
    public class WinChartViewer : PictureBox
    {
        private BaseChart grafico;

        public string ImageMap { get; set; }

        public BaseChart Chart
        {
            get { return grafico; }
            set
            {
                grafico = value;
                Image = value?.makeImage();
            }
        }
    }
}
