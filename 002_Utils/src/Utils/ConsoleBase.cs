/*
 * Output sink with colour-coded message kinds. Each helper passes a fixed background and
 * foreground pair to Print, whose base version, like the other virtual members, does nothing until
 * a subclass overrides it.
 */
namespace Utils
{
    public class ConsoleBase
    {
        public virtual void Cls() {
        }

        public virtual void CR() {
        }

        public virtual int GetConsolePos() {
            return 0;
        }

        public virtual void ClearTextFromPos(int pos) {
        }

        /// <summary>
        /// back is the background colour and fore the text colour, both given as 32-bit colour
        /// values.
        /// </summary>
        public virtual void Print(string text, uint back = 0xFFFFFFFFu, uint fore = 0xFF000000u) {
        }

        public void Ok(string text) {
            Print(text, 0xFF2E8B57, 0xFFFFFFFF);
        }

        public void Info(string text) {
            Print(text, 0xFFDDDDDD, 0xFF000000);
        }

        public void Error(string text) {
            Print(text, 0xFFFF0000, 0xFFFFFFFF);
        }

        public void Warning(string text) {
            Print(text, 0xFFFFFF00, 0xFF000000);
        }

        public void Debug(string text) {
            Print(text, 0xFF000000, 0xFFFFFFFF);
        }

        public void Progress(string text) {
            Print(text, 0xFFFFFFFF, 0xFF2E8B57);
        }
    }
}
