/*
 * Checks two ErrorMessages entries: one with its text and one whose text is empty.
 */
using Xunit;

public class ErrorMessagesTests
{
    [Fact]
    public void LooksUpTheTextOfACode()
    {
        Assert.Equal("No se encontraron los parámetros necesarios para la operación XXXXX", Resources.ErrorMessages.A2000);
        Assert.Equal("", Resources.ErrorMessages.D4437);
    }
}
