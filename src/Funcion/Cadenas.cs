namespace Funcion
{
    // String helpers of the Funcion library; its callers only create it.
    public class Cadenas
    {
    }
}
