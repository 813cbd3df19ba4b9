/*
 * Reads a type's public MethodInfo fields with a null target and returns one line for each field
 * holding null, or an empty string when there are none.
 */
using System.Reflection;

class MethodsValidator
{
    public static string Validate(System.Type type)
    {
        string result = string.Empty;
        System.Reflection.FieldInfo[] fields = type.GetFields();
        int index = 0;
        foreach (System.Reflection.FieldInfo field in fields)
        {
            if (field.FieldType.Equals(typeof(MethodInfo)))
            {
                System.Reflection.MethodInfo method = field.GetValue(null) as System.Reflection.MethodInfo;
                if (method == null)
                {
                    result += string.Format("Index: {0}, Name: {1} failed; \r\n", index, field.Name);
                }
                // The index counts only MethodInfo fields, not all fields.
                index++;
            }
        }

        return result;
    }
}
