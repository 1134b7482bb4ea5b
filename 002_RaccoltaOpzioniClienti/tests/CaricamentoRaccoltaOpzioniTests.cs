using Xunit;

namespace RaccoltaOpzioniClienti.Tests
{
    // Le finestre si aprono sul display Xvfb avviato dal comando di test.
    public class CaricamentoRaccoltaOpzioniTests
    {
        [Theory]
        [InlineData("")]
        [InlineData("1.0|x:127.0.0.1:x:sa:pw")]
        public void RaccogliOpzioniTabelle_ParametroIncompleto_RestituisceFalse(string parametro)
        {
            var form = new CaricamentoRaccoltaOpzioni("");

            Assert.False(form.RaccogliOpzioniTabelle(parametro));
        }
    }
}
