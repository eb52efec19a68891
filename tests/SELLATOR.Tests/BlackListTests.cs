using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.XPath;
using SELLATOR;
using UMAPILib;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class BlackListTests
{
    public BlackListTests()
    {
        TestEnv.UseDataLinks();
        TestEnv.Sql("DELETE FROM DTSAFBLACKLISTBENEFCPTE;\nDELETE FROM DTSAFBLACKLISTBENEF;\nDELETE FROM UM_PASSWORD_POLICY;\nDELETE FROM DTSAFTRNRISK;");
    }

    private static UMAPIUser User(string p_strCode)
    {
        return new UMAPIUser { Code = p_strCode, Workgroup = TestEnv.Workgroup };
    }

    private static void Policy(int p_iFourEyes, int p_iActivate)
    {
        TestEnv.Sql("DELETE FROM UM_PASSWORD_POLICY;\nINSERT INTO UM_PASSWORD_POLICY (FOUREYES_BLACKLIST, ACTIVATE_BLACKLIST) VALUES (" + p_iFourEyes + ", " + p_iActivate + ");");
    }

    private static BlackList.Identity Collective(string p_strId, string p_strCreator)
    {
        return new BlackList.Identity { IDTYPE = 1, VPNAME = "ORIG1", IDCOLLECTIVE = p_strId, BODYTYPE = 1, BENEF_ID_OTHER_TYPE = -1, BENEF_RIB_TYPE = -1, SOURCE = 0, FULLVUNAME_CREA = p_strCreator };
    }

    private static BlackList.Identity Individual(string p_strName, string p_strCreator)
    {
        return new BlackList.Identity { IDTYPE = 0, VPNAME = "ORIG1", BENEF_RAISOC = p_strName, BODYTYPE = 2, BENEF_COUNTRY = "FR", BIRTHDATE = "1980-03-14", BENEF_ID_OTHER_TYPE = -1, BENEF_RIB_TYPE = -1, SOURCE = 0, FULLVUNAME_CREA = p_strCreator };
    }

    [Fact]
    public void CollectiveEntryIsCreatedFoundUpdatedListedAndDeleted()
    {
        var l_oIdentity = Collective("GRP-01", "ALICE");
        BlackList.CollectCreate(User("ALICE"), ref l_oIdentity);
        Assert.True(l_oIdentity.ELMNTID > 0);

        var l_oFound = Collective("GRP-01", null);
        BlackList.CollectFindWithIdcollective(User("BOB"), ref l_oFound);
        Assert.Equal(l_oIdentity.ELMNTID, l_oFound.ELMNTID);
        Assert.Equal(1, l_oFound.STATUS);

        var l_oNew = Collective("GRP-01", null);
        l_oNew.BENEF_COUNTRY = "BE";
        l_oNew.FULLVUNAME_MOD = "BOB";
        BlackList.CollectUpdate(User("BOB"), l_oFound, l_oNew);
        var l_oRead = new BlackList.Identity { ELMNTID = l_oIdentity.ELMNTID };
        BlackList.GetIdentity(User("BOB"), ref l_oRead);
        Assert.Equal("BE", l_oRead.BENEF_COUNTRY);
        Assert.Equal("BOB", l_oRead.FULLVUNAME_MOD);
        Assert.Single(BlackList.IdentitiesList(User("BOB"), new BlackList.Identity { IDTYPE = 1 }));
        Assert.Empty(BlackList.IdentitiesList(User("BOB"), new BlackList.Identity { IDTYPE = 0 }));

        BlackList.CollectDelete(User("CAROL"), l_oRead);
        Assert.Empty(BlackList.IdentitiesList(User("BOB"), new BlackList.Identity { IDTYPE = 1 }));
    }

    [Fact]
    public void ActivationWorkflowMakesNewEntriesPendingUntilActivated()
    {
        Policy(0, 1);
        var l_oCollective = Collective("GRP-03", "ALICE");
        BlackList.CollectCreate(User("ALICE"), ref l_oCollective);
        var l_oIndividual = Individual("ACME SA", "ALICE");
        BlackList.IndivCreate(User("ALICE"), ref l_oIndividual, new List<BlackList.IdentityAccount>());
        Assert.Equal(2, BlackList.CountInactive(User("BOB")));

        BlackList.CollectActivate(User("BOB"), l_oCollective);
        BlackList.IndivActivate(User("BOB"), l_oIndividual);
        Assert.Equal(0, BlackList.CountInactive(User("BOB")));

        BlackList.CollectDeactivate(User("BOB"), l_oCollective);
        BlackList.IndivDeactivate(User("BOB"), l_oIndividual);
        Assert.Equal(2, BlackList.CountInactive(User("BOB")));

        Policy(0, 0);
        Assert.Equal("Activation is disabled", Assert.Throws<Exception>(() => BlackList.CollectActivate(User("BOB"), l_oCollective)).Message);
    }

    [Fact]
    public void IndividualEntryIsCreatedWithItsAccountsUpdatedAndDeleted()
    {
        var l_oAccounts = new List<BlackList.IdentityAccount>
        {
            new BlackList.IdentityAccount { BENEF_RIB = "30004000031234567890143", BENEF_BANK_BIC = "BNPAFRPP", BENEF_BANK_COUNTRY = "FR", BENEF_RIB_TYPE = 1, BENEF_IBAN_COUNTRY = "FR", BENEF_IBAN_KEY = "76" },
            new BlackList.IdentityAccount { BENEF_RIB = "ES9121000418450200051332", BENEF_RIB_TYPE = -1 }
        };
        var l_oIdentity = Individual("DUPONT SARL", "ALICE");
        BlackList.IndivCreate(User("ALICE"), ref l_oIdentity, l_oAccounts);

        var l_oFound = new BlackList.Identity { VPNAME = "ORIG1", BENEF_RAISOC = "DUPONT SARL" };
        BlackList.IndivFindWithRaisoc(User("BOB"), ref l_oFound);
        Assert.Equal(l_oIdentity.ELMNTID, l_oFound.ELMNTID);
        Assert.Equal("1980-03-14", l_oFound.BIRTHDATE);
        var l_oRead = new List<BlackList.IdentityAccount>();
        BlackList.GetIdentityAccounts(User("BOB"), l_oFound, ref l_oRead);
        Assert.Equal(2, l_oRead.Count);
        Assert.Contains(l_oRead, a => a.BENEF_BANK_BIC == "BNPAFRPP" && a.BENEF_IBAN_KEY == "76" && a.BENEF_RIB_TYPE == 1);

        var l_oNew = new BlackList.Identity { BENEF_TOWN = "LYON", BODYTYPE = -1, BENEF_ID_OTHER_TYPE = -1, BENEF_RIB_TYPE = -1, FULLVUNAME_MOD = "BOB" };
        BlackList.IndivUpdate(User("BOB"), l_oFound, l_oNew,
            new List<BlackList.IdentityAccount> { new BlackList.IdentityAccount { BENEF_RIB = "DE89370400440532013000", BENEF_RIB_TYPE = -1 } },
            new List<BlackList.IdentityAccount> { l_oAccounts[1] });
        BlackList.GetIdentity(User("BOB"), ref l_oFound);
        Assert.Equal("LYON", l_oFound.BENEF_TOWN);
        l_oRead.Clear();
        BlackList.GetIdentityAccounts(User("BOB"), l_oFound, ref l_oRead);
        Assert.Equal(new[] { "30004000031234567890143", "DE89370400440532013000" }, l_oRead.ConvertAll(a => a.BENEF_RIB).ToArray());

        BlackList.IndivDelete(User("CAROL"), l_oFound);
        Assert.Empty(BlackList.IdentitiesList(User("BOB"), new BlackList.Identity { IDTYPE = 0 }));
        Assert.Equal(0L, Convert.ToInt64(TestEnv.Scalar("SELECT COUNT(*) FROM DTSAFBLACKLISTBENEFCPTE")));
    }

    [Fact]
    public void IndividualCreatedTwiceUnderOneNameKeepsItsAccounts()
    {
        var l_oFirst = Individual("TWIN SA", "ALICE");
        BlackList.IndivCreate(User("ALICE"), ref l_oFirst, new List<BlackList.IdentityAccount>());
        var l_oSecond = Individual("TWIN SA", "ALICE");
        BlackList.IndivCreate(User("ALICE"), ref l_oSecond, new List<BlackList.IdentityAccount> { new BlackList.IdentityAccount { BENEF_RIB = "DE89370400440532013000", BENEF_RIB_TYPE = -1 } });
        Assert.NotEqual(l_oFirst.ELMNTID, l_oSecond.ELMNTID);
        var l_oRead = new List<BlackList.IdentityAccount>();
        BlackList.GetIdentityAccounts(User("BOB"), l_oSecond, ref l_oRead);
        Assert.Single(l_oRead);
    }

    [Fact]
    public void IndividualCreateRollsBackTheIdentityWhenAnAccountFails()
    {
        var l_oIdentity = Individual("ROLLBACK SA", "ALICE");
        var l_oAccounts = new List<BlackList.IdentityAccount> { new BlackList.IdentityAccount { BENEF_RIB = null, BENEF_RIB_TYPE = -1 } };
        Assert.ThrowsAny<Exception>(() => BlackList.IndivCreate(User("ALICE"), ref l_oIdentity, l_oAccounts));
        Assert.Empty(BlackList.IdentitiesList(User("ALICE"), new BlackList.Identity { IDTYPE = 0 }));
    }

    [Fact]
    public void FourEyesRefusesTheLastEditor()
    {
        Policy(1, 0);
        var l_oIdentity = Collective("GRP-04", "ALICE");
        BlackList.CollectCreate(User("ALICE"), ref l_oIdentity);
        BlackList.GetIdentity(User("ALICE"), ref l_oIdentity);
        Assert.Equal("4 eyes error", Assert.Throws<Exception>(() => BlackList.CollectDelete(User("ALICE"), l_oIdentity)).Message);

        BlackList.CollectDelete(User("BOB"), l_oIdentity);
        Assert.Empty(BlackList.IdentitiesList(User("BOB"), new BlackList.Identity { IDTYPE = 1 }));
    }

    [Fact]
    public void RiskTransactionsAreListedUnderThePaymentControlWidget()
    {
        TestEnv.Sql("INSERT INTO DTSAFTRNRISK (RISKID, RISKTYPE) VALUES (2, 1);\nINSERT INTO DTSAFTRNRISK (RISKID, RISKTYPE) VALUES (1, 0);");
        XPathNavigator l_oNav = new XPathDocument(new StringReader("<widgets><widget n='PAYCTRLPROC'><model m='TREASURY'/></widget></widgets>")).CreateNavigator();

        var l_oList = new List<RISKTRANS.Risktrans>();
        new RISKTRANS(l_oNav, "TREASURY", "fcs", User("ALICE")).GetList(ref l_oList);
        Assert.Equal(new[] { 1, 2 }, l_oList.ConvertAll(r => r.riskid).ToArray());
        Assert.Equal(1, l_oList[1].risktype);

        Assert.Throws<Exception>(() => new RISKTRANS(l_oNav, "UNKNOWN", "fcs", User("ALICE")));
    }
}
