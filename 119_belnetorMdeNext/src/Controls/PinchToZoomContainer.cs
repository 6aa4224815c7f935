using Xamarin.Forms;
using Xamarin.Forms.Internals;

namespace belnetor.Mde.Next.Controls
{
    public class PinchToZoomContainer : ContentView
    {
        /// <summary>
        /// currentScale persists across gestures, so each pinch grows or shrinks the zoom left by
        /// the previous one.
        /// </summary>
        double currentScale = 1;
        double startScale = 1;
        double xOffset = 0;
        double yOffset = 0;

        public PinchToZoomContainer()
        {
            var pinchGesture = new PinchGestureRecognizer();
            pinchGesture.PinchUpdated += OnPinchUpdated;
            GestureRecognizers.Add(pinchGesture);
        }

        private void OnPinchUpdated(object sender, PinchGestureUpdatedEventArgs e)
        {
            if (e.Status == GestureStatus.Started)
            {
                // store the current scale factor applied to the wrapped user interface element,
                // and zero the components for the center point of the translate transform.
                startScale = Content.Scale;
                // Anchoring at the top-left corner makes scaling grow right and down, which the
                // translation maths below assumes.
                Content.AnchorX = 0;
                Content.AnchorY = 0;
            }
            if (e.Status == GestureStatus.Running)
            {
                // calculate the scale factor to be applied.
                currentScale += (e.Scale - 1) * startScale;
                // Zoom never drops below 1, so content can be enlarged but never shrunk beneath
                // its laid-out size.
                currentScale = System.Math.Max(1, currentScale);

                // the ScaleOrigin is in relative coordinates to the wrapped user interface element,
                // so get the X pixel coordinate.
                double renderedX = Content.X + xOffset;
                // Converts the current offset into a fraction of the container, e.g. an offset of
                // -50 in a 200-wide container gives -0.25.
                double deltaX = renderedX / Width;
                // Ratio between container width and scaled content width, e.g. 200 / (200 * 2) =
                // 0.5 at a start scale of 2.
                double deltaWidth = Width / (Content.Width*startScale);
                double originX = (e.ScaleOrigin.X - deltaX) * deltaWidth;

                // the ScaleOrigin is in relative coordinates to the wrapped user interface element,
                // so get the Y pixel coordinate.
                double renderedY = Content.Y + yOffset;
                double deltaY = renderedY / Height;
                double deltaHeight = Height / (Content.Height*startScale);
                double originY = (e.ScaleOrigin.Y - deltaY) * deltaHeight;

                // calculate the transformed element pixel coordinates.
                double targetX = xOffset - (originX * Content.Width) * (currentScale-startScale);
                double targetY = yOffset - (originY * Content.Height) * (currentScale-startScale);

                // apply translation based on the change in origin.
                Content.TranslationX = targetX.Clamp(-Content.Width * (currentScale - 1), 0);
                Content.TranslationY = targetY.Clamp(-Content.Height * (currentScale - 1), 0);

                // apply scale factor
                Content.Scale = currentScale;
            }
            // Offsets are stored only when a pinch completes, so the next pinch starts from where
            // this one left the content.
            if (e.Status == GestureStatus.Completed)
            {
                // store the translation delta's of the wrapped user interface element.
                xOffset = Content.TranslationX;
                yOffset = Content.TranslationY;
            }
        }
    }
}
