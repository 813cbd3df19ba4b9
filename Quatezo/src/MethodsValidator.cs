using System.Reflection;

class MethodsValidator
{
    /// <summary>
    /// Returns an empty string when every public MethodInfo field holds a value. Otherwise it lists
    /// each null field.
    /// </summary>
    public static string Validate(System.Type type)
    {
        string result = string.Empty;
        System.Reflection.FieldInfo[] f = type.GetFields();
        int i = 0;
        // The index counts only fields of type MethodInfo, so other fields leave it unchanged.
        foreach (System.Reflection.FieldInfo fi in f)
        {
            if (fi.FieldType.Equals(typeof(MethodInfo)))
            {
                // Passing null as the instance reads the field as static.
                System.Reflection.MethodInfo mi = fi.GetValue(null) as System.Reflection.MethodInfo;
                if (mi == null)
                {
                    result += string.Format("Index: {0}, Name: {1} failed; \r\n", i, fi.Name);
                }
                i++;
            }
        }

        return result;
    }
}
