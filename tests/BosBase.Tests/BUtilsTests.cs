/*
 * Round-trip checks of BUtils. AyCompress changes text that AyDeCompress restores, and a null ref
 * decompresses to empty text. TBTEncrypt hides a secret that TBTDecrypt and StrDec both restore,
 * and HashKey is repeatable and differs between inputs.
 */
using BosBase;
using Xunit;

public class BUtilsTests
{
    [Fact]
    public void CompressedAndEncryptedTextTurnsBack()
    {
        string config = "{\"E_DBNAME\":\"Trạm 01\"}";
        string packed = BUtils.AyCompress(config);
        Assert.NotEqual(config, packed);
        Assert.Equal(config, BUtils.AyDeCompress(ref packed));

        string secret = "Server=x;Database=BOS;Password=p'1";
        string sealedText = BUtils.TBTEncrypt(secret);
        Assert.DoesNotContain("p'1", sealedText);
        Assert.Equal(secret, BUtils.TBTDecrypt(sealedText));
        Assert.Equal(secret, BUtils.StrDec(sealedText));
    }

    [Fact]
    public void EmptyCompressedValueGivesEmptyText()
    {
        string missing = null;
        Assert.Equal("", BUtils.AyDeCompress(ref missing));
    }

    [Fact]
    public void HashKeyIsStableAndDistinguishesInputs()
    {
        Assert.Equal(BUtils.HashKey("abc"), BUtils.HashKey("abc"));
        Assert.NotEqual(BUtils.HashKey("abc"), BUtils.HashKey("abd"));
        // Only the 64-character length of the key is pinned, not its value.
        Assert.Equal(64, BUtils.HashKey("abc").Length);
    }
}
