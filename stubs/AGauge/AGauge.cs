// Stand-in for the third-party analog gauge control AGauge (System.Windows.Forms.AGauge): the
// properties 175's designer sets, drawn plainly: base arc, major/inter/minor scale lines, numbers,
// and a needle at Value between MinValue and MaxValue.
using System.Drawing;
using System.Drawing.Drawing2D;

namespace System.Windows.Forms
{
    public enum AGaugeNeedleColor { Gray, Red, Green, Blue, Yellow, Violet, Magenta }

    public enum NeedleType { Advance, Simple }

    public class AGauge : Control
    {
        private float _value, _minValue, _maxValue = 100f;

        public AGauge()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint, true);
        }

        public Color BaseArcColor { get; set; } = Color.Gray;
        public int BaseArcRadius { get; set; } = 80;
        public int BaseArcStart { get; set; } = 135;
        public int BaseArcSweep { get; set; } = 270;
        public int BaseArcWidth { get; set; } = 2;
        public Point Center { get; set; } = new Point(100, 100);

        public float MinValue { get => _minValue; set { _minValue = value; Invalidate(); } }
        public float MaxValue { get => _maxValue; set { _maxValue = value; Invalidate(); } }
        public float Value { get => _value; set { _value = Math.Min(Math.Max(value, _minValue), _maxValue); Invalidate(); } }

        public AGaugeNeedleColor NeedleColor1 { get; set; } = AGaugeNeedleColor.Gray;
        public Color NeedleColor2 { get; set; } = Color.DimGray;
        public int NeedleRadius { get; set; } = 80;
        public NeedleType NeedleType { get; set; } = NeedleType.Advance;
        public int NeedleWidth { get; set; } = 2;

        public Color ScaleLinesInterColor { get; set; } = Color.Black;
        public int ScaleLinesInterInnerRadius { get; set; } = 73;
        public int ScaleLinesInterOuterRadius { get; set; } = 80;
        public int ScaleLinesInterWidth { get; set; } = 1;
        public Color ScaleLinesMajorColor { get; set; } = Color.Black;
        public int ScaleLinesMajorInnerRadius { get; set; } = 70;
        public int ScaleLinesMajorOuterRadius { get; set; } = 80;
        public float ScaleLinesMajorStepValue { get; set; } = 50f;
        public int ScaleLinesMajorWidth { get; set; } = 2;
        public Color ScaleLinesMinorColor { get; set; } = Color.Gray;
        public int ScaleLinesMinorInnerRadius { get; set; } = 75;
        public int ScaleLinesMinorOuterRadius { get; set; } = 80;
        public int ScaleLinesMinorTicks { get; set; } = 9;
        public int ScaleLinesMinorWidth { get; set; } = 1;
        public Color ScaleNumbersColor { get; set; } = Color.Black;
        public string ScaleNumbersFormat { get; set; }
        public int ScaleNumbersRadius { get; set; } = 95;
        public int ScaleNumbersRotation { get; set; }
        public int ScaleNumbersStartScaleLine { get; set; }
        public int ScaleNumbersStepScaleLines { get; set; } = 1;

        private double AngleOf(float v)
        {
            float range = _maxValue - _minValue;
            double part = range <= 0 ? 0 : (v - _minValue) / range;
            return (BaseArcStart + part * BaseArcSweep) * Math.PI / 180.0;
        }

        private PointF At(double angle, float radius)
        {
            return new PointF(Center.X + (float)(radius * Math.Cos(angle)), Center.Y + (float)(radius * Math.Sin(angle)));
        }

        private void Line(Graphics g, Color color, int width, double angle, int inner, int outer)
        {
            using (var pen = new Pen(color, width))
                g.DrawLine(pen, At(angle, inner), At(angle, outer));
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            Graphics g = e.Graphics;
            g.SmoothingMode = SmoothingMode.AntiAlias;

            using (var pen = new Pen(BaseArcColor, BaseArcWidth))
                g.DrawArc(pen, Center.X - BaseArcRadius, Center.Y - BaseArcRadius, 2 * BaseArcRadius, 2 * BaseArcRadius, BaseArcStart, BaseArcSweep);

            if (ScaleLinesMajorStepValue > 0 && _maxValue > _minValue)
            {
                int line = 0;
                for (float v = _minValue; v <= _maxValue + ScaleLinesMajorStepValue / 1000f; v += ScaleLinesMajorStepValue, line++)
                {
                    Line(g, ScaleLinesMajorColor, ScaleLinesMajorWidth, AngleOf(v), ScaleLinesMajorInnerRadius, ScaleLinesMajorOuterRadius);
                    if (v < _maxValue)
                    {
                        for (int t = 1; t <= ScaleLinesMinorTicks; t++)
                        {
                            float m = v + ScaleLinesMajorStepValue * t / (ScaleLinesMinorTicks + 1);
                            if (m > _maxValue) break;
                            bool inter = ScaleLinesMinorTicks % 2 == 1 && t == (ScaleLinesMinorTicks + 1) / 2;
                            if (inter)
                                Line(g, ScaleLinesInterColor, ScaleLinesInterWidth, AngleOf(m), ScaleLinesInterInnerRadius, ScaleLinesInterOuterRadius);
                            else
                                Line(g, ScaleLinesMinorColor, ScaleLinesMinorWidth, AngleOf(m), ScaleLinesMinorInnerRadius, ScaleLinesMinorOuterRadius);
                        }
                    }
                    if (line >= ScaleNumbersStartScaleLine && ScaleNumbersStepScaleLines > 0 && (line - ScaleNumbersStartScaleLine) % ScaleNumbersStepScaleLines == 0)
                    {
                        string text = v.ToString(ScaleNumbersFormat);
                        SizeF size = g.MeasureString(text, Font);
                        PointF p = At(AngleOf(v), ScaleNumbersRadius);
                        using (var brush = new SolidBrush(ScaleNumbersColor))
                            g.DrawString(text, Font, brush, p.X - size.Width / 2, p.Y - size.Height / 2);
                    }
                }
            }

            double needle = AngleOf(_value);
            Color color1 = Color.FromName(NeedleColor1.ToString());
            if (NeedleType == NeedleType.Advance)
            {
                PointF tip = At(needle, NeedleRadius);
                PointF left = At(needle - Math.PI / 2, NeedleWidth * 2);
                PointF right = At(needle + Math.PI / 2, NeedleWidth * 2);
                using (var brush = new SolidBrush(color1))
                    g.FillPolygon(brush, new[] { left, tip, right });
                using (var brush = new SolidBrush(NeedleColor2))
                    g.FillEllipse(brush, Center.X - NeedleWidth * 3, Center.Y - NeedleWidth * 3, NeedleWidth * 6, NeedleWidth * 6);
            }
            else
            {
                Line(g, color1, NeedleWidth, needle, 0, NeedleRadius);
            }
        }
    }
}
