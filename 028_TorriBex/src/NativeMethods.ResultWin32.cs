/*
 * Looks up the name of the public field on ResultWin32 whose value equals a given result code,
 * using reflection.
 */
namespace TorriBex
{
    internal static partial class NativeMethods
    {
        public partial class ResultWin32
        {
            public static string GetErrorName(int result)
            {
                System.Reflection.FieldInfo[] fields = typeof(ResultWin32).GetFields();
                foreach (System.Reflection.FieldInfo field in fields)
                {
                    // When several fields share a code, the first one GetFields returns wins.
                    if ((int)field.GetValue(null) == result)
                        return field.Name;
                }
                // An unmatched code returns an empty string, not null.
                return string.Empty;
            }
        }
    }
}
