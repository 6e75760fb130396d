/*
 * Wraps a compiled pixel shader as a WPF effect whose settings are dependency properties. One
 * static PixelShader, loaded from a resource in this assembly, is shared by every instance. Each
 * property is registered with PixelShaderConstantCallback, so a change is copied into that
 * property's numbered shader constant register. Input is bound to sampler register 0. The
 * constructor pushes every current value once, so the shader starts with the registered defaults.
 */
using System;
using System.Windows.Media;
using System.Windows.Media.Effects;
using System.Windows;

namespace Fenvalix.Common
{
    public class MagnifyExEffect : ShaderEffect
    {
        /// <summary>
        /// Assigns the shared shader, then calls UpdateShaderValue for each property. The constant
        /// callbacks fire only when a value changes, so without these calls the registers would not
        /// receive the defaults. A property added later needs its own call here.
        /// </summary>
        public MagnifyExEffect()
        {
            PixelShader = pixelShader;
            UpdateShaderValue(InputProperty);
            UpdateShaderValue(CenterPointProperty);
            UpdateShaderValue(RadiusProperty);
            UpdateShaderValue(MagnificationAmountProperty);
            UpdateShaderValue(AspectRatioProperty);
            UpdateShaderValue(AngleProperty);
            UpdateShaderValue(OriginProperty);
            UpdateShaderValue(FarCornerProperty);
            UpdateShaderValue(HeightPxProperty);
            UpdateShaderValue(WidthPxProperty);
            UpdateShaderValue(ShapeTypeProperty);
        }

        /// <summary>
        /// Brush that the shader samples; by default WPF fills it with the rendered image of the
        /// element the effect is applied to.
        /// </summary>
        public Brush Input
        {
            get { return (Brush)this.GetValue(InputProperty); }
            set { this.SetValue(InputProperty, value); }
        }

        public Point CenterPoint
        {
            get { return (Point)this.GetValue(CenterPointProperty); }
            set { this.SetValue(CenterPointProperty, value); }
        }

        public double Radius
        {
            get { return (double)this.GetValue(RadiusProperty); }
            set { this.SetValue(RadiusProperty, value); }
        }

        public double MagnificationAmount
        {
            get { return (double)this.GetValue(MagnificationAmountProperty); }
            set { this.SetValue(MagnificationAmountProperty, value); }
        }

        public double AspectRatio
        {
            get { return (double)this.GetValue(AspectRatioProperty); }
            set { this.SetValue(AspectRatioProperty, value); }
        }

        public double Angle
        {
            get { return (double)this.GetValue(AngleProperty); }
            set { this.SetValue(AngleProperty, value); }
        }

        public Point Origin
        {
            get { return (Point)this.GetValue(OriginProperty); }
            set { this.SetValue(OriginProperty, value); }
        }

        public Point FarCorner
        {
            get { return (Point)this.GetValue(FarCornerProperty); }
            set { this.SetValue(FarCornerProperty, value); }
        }

        public double HeightPx
        {
            get { return (double)this.GetValue(HeightPxProperty); }
            set { this.SetValue(HeightPxProperty, value); }
        }

        public double WidthPx
        {
            get { return (double)this.GetValue(WidthPxProperty); }
            set { this.SetValue(WidthPxProperty, value); }
        }

        /// <summary>
        /// Typed as double because shader constants are floating point; the shader reads it from
        /// register 5, and the values it accepts are defined in the shader.
        /// </summary>
        public double ShapeType
        {
            get { return (double)this.GetValue(ShapeTypeProperty); }
            set { this.SetValue(ShapeTypeProperty, value); }
        }

        /// <summary>
        /// Static, so one shader object is loaded and shared by all instances. Its initializer runs
        /// before the property fields below, and resolving the URI needs the .ps file built into
        /// this assembly as a resource.
        /// </summary>
        private static PixelShader pixelShader = new PixelShader()
        {
            UriSource = MakePackUri("Effects/MagnifyExEffect.ps")
        };

        public static Uri MakePackUri(string relativeFile)
        {
            string assemblyShortName = typeof(MagnifyExEffect).Assembly.ToString().Split(',')[0];
            return new Uri("pack://application:,,,/" + assemblyShortName + ";component/" + relativeFile);
        }

        public static readonly DependencyProperty InputProperty = ShaderEffect.RegisterPixelShaderSamplerProperty("Input", typeof(MagnifyExEffect), 0);
        /// <summary>
        /// The number given to PixelShaderConstantCallback is the float constant register (c0, c1,
        /// ...) that receives the value, and it must match the shader's declarations. The numbers
        /// do not follow declaration order: for example, Angle goes to c29 and ShapeType to c5. A
        /// Point fills two components of its register.
        /// </summary>
        public static readonly DependencyProperty CenterPointProperty = DependencyProperty.Register("CenterPoint", typeof(Point), typeof(MagnifyExEffect), new UIPropertyMetadata(new Point(.5, .5), PixelShaderConstantCallback(0)));
        public static readonly DependencyProperty RadiusProperty = DependencyProperty.Register("Radius", typeof(double), typeof(MagnifyExEffect), new UIPropertyMetadata(.25, PixelShaderConstantCallback(1)));
        public static readonly DependencyProperty MagnificationAmountProperty = DependencyProperty.Register("MagnificationAmount", typeof(double), typeof(MagnifyExEffect), new UIPropertyMetadata(2.0, PixelShaderConstantCallback(2)));
        public static readonly DependencyProperty AspectRatioProperty = DependencyProperty.Register("AspectRatio", typeof(double), typeof(MagnifyExEffect), new UIPropertyMetadata(1.5, PixelShaderConstantCallback(4)));
        public static readonly DependencyProperty AngleProperty = DependencyProperty.Register("Angle", typeof(double), typeof(MagnifyExEffect), new UIPropertyMetadata(0.0, PixelShaderConstantCallback(29)));

        /// <summary>
        /// Origin defaults to (0.4,0.45) and FarCorner to (0.6,0.55). Together they make a box 0.2
        /// wide and 0.1 high, centred on (0.5,0.5), the same point as the CenterPoint default.
        /// </summary>
        public static readonly DependencyProperty OriginProperty = DependencyProperty.Register("Origin", typeof(Point), typeof(MagnifyExEffect), new UIPropertyMetadata(new Point(0.4, 0.45), PixelShaderConstantCallback(6)));
        public static readonly DependencyProperty FarCornerProperty = DependencyProperty.Register("FarCorner", typeof(Point), typeof(MagnifyExEffect), new UIPropertyMetadata(new Point(0.6, 0.55), PixelShaderConstantCallback(7)));
        /// <summary>
        /// HeightPx and WidthPx both default to 2000.0 and are sent unchanged as floats to c8 and
        /// c9.
        /// </summary>
        public static readonly DependencyProperty HeightPxProperty = DependencyProperty.Register("HeightPx", typeof(double), typeof(MagnifyExEffect), new UIPropertyMetadata(2000.0, PixelShaderConstantCallback(8)));
        public static readonly DependencyProperty WidthPxProperty = DependencyProperty.Register("WidthPx", typeof(double), typeof(MagnifyExEffect), new UIPropertyMetadata(2000.0, PixelShaderConstantCallback(9)));
        public static readonly DependencyProperty ShapeTypeProperty = DependencyProperty.Register("ShapeType", typeof(double), typeof(MagnifyExEffect), new UIPropertyMetadata(1.0, PixelShaderConstantCallback(5)));
    }
}
