/*
 * Checks that KeyEvents delivers synthesised key presses to the focused control of a real Windows
 * Forms window. It types a, Shift+b, 7, Backspace and c, which must leave "aBc" in the TextBox.
 */
using System.Diagnostics;
using System.Windows.Forms;
using Xunit;

namespace CALNORA.RS.Calravel.Framework.Utilities.Tests
{
    public class KeyEventsTests
    {
        /// <summary>
        /// Runs the message loop in 10 ms steps until the condition holds or about 5 seconds pass,
        /// so focus and queued input get handled. On timeout it simply returns, and the assertion
        /// that follows decides the outcome.
        /// </summary>
        private static void PumpUntil(System.Func<bool> fnDone)
        {
            Stopwatch clsWatch = Stopwatch.StartNew();
            do
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(10);
            } while (!fnDone() && clsWatch.ElapsedMilliseconds < 5000);
        }

        [Fact]
        public void KeyClicksReachTheFocusedTextBox()
        {
            using (Form clsForm = new Form())
            {
                TextBox clsTextBox = new TextBox();
                clsForm.Controls.Add(clsTextBox);
                clsForm.Show();
                clsTextBox.Focus();
                PumpUntil(() => clsTextBox.Focused);

                KeyEvents.GenerateKeyClick(Keys.A);
                KeyEvents.GenerateKeyDown(Keys.ShiftKey);
                KeyEvents.GenerateKeyClick(Keys.B);
                KeyEvents.GenerateKeyUp(Keys.ShiftKey);
                KeyEvents.GenerateKeyClick(Keys.D7);
                // Backspace deletes the 7, which is why the expected text holds no digit.
                KeyEvents.GenerateKeyClick(Keys.Back);
                KeyEvents.GenerateKeyClick(Keys.C);
                PumpUntil(() => clsTextBox.Text == "aBc");

                Assert.Equal("aBc", clsTextBox.Text);
            }
        }
    }
}
