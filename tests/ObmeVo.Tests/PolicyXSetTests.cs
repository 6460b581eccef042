/*
 * Checks the XSetData row store behind Policy: ids numbered per node, one shared table per row
 * type, Policy helpers that create group rows on demand, and serialization of a policy together
 * with its data. Serialization goes through the reference-preserving serializer used by the
 * IPolicies contract.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.ServiceModel.Description;
using ObmeVo;
using ObmeVo.Insurance;
using ObmeVo.Insurance.Policy;
using ObmeVo.Insurance.Policy.XSet;
using Xunit;

public class PolicyXSetTests
{
    /// <summary>
    /// The policy info row is added to its table before the Policy is built, since the Policy
    /// receives only its XSetID.
    /// </summary>
    private static Policy NewPolicy(XSetData data)
    {
        PolicyInfoRow info = new PolicyInfoRow();
        data.GetTable<PolicyInfoRow>().Add(info);
        return new Policy(data, info.XSetID);
    }

    [Fact]
    public void AddNumbersNewRowsInTheNodeBlockAndKeepsGivenIds()
    {
        XSetData data = new XSetData { NodeID = 3 };
        XSetTable<CoverageRow> coverages = data.GetTable<CoverageRow>();
        CoverageRow first = new CoverageRow();
        coverages.Add(first);
        FormRow form = new FormRow();
        data.GetTable<FormRow>().Add(form);
        CoverageRow given = new CoverageRow { XSetID = 77 };
        coverages.Add(given);

        // With NodeID 3, new rows are numbered from 300001. The counter is shared across tables,
        // so the form added next gets 300002, and an id set before Add is kept as is.
        Assert.Equal(300001, first.XSetID);
        Assert.Equal(300002, form.XSetID);
        Assert.Equal(77, given.XSetID);
        Assert.Same(coverages, data.GetTable<CoverageRow>());
    }

    [Fact]
    public void PolicyNodeAddsAndReadsCoveragesFormsAndAdditionalInterests()
    {
        XSetData data = new XSetData();
        Policy policy = NewPolicy(data);
        Coverage coverage = policy.AddCoverage();
        policy.AddCoverage();
        policy.AddForm();
        coverage.AddForm();
        policy.AddAdditionalInterest();
        // A second node over the same record finds the group rows the first one made.
        new Policy(data, data.GetTable<PolicyInfoRow>()[0].XSetID).AddCoverage();

        // There are three coverages: two added through the first node and one through the second,
        // all under the single CoveragesRow group.
        Assert.Equal(3, policy.GetCoverages().Count);
        Assert.Single(policy.GetForms());
        Assert.Single(coverage.GetForms());
        Assert.Single(policy.GetAdditionalInterests());
        Assert.Empty(coverage.GetCoverages());
        CoveragesRow group = Assert.Single(data.GetTable<CoveragesRow>());
        Assert.All(data.GetTable<CoverageRow>(), c => Assert.Equal(group.XSetID, c.ParentXSETID));
        // Two FormsRow groups exist, one for the policy and one for the coverage that received a
        // form.
        Assert.Equal(2, data.GetTable<FormsRow>().Count);
        Assert.Single(data.GetTable<AdditionalInterestsRow>());
    }

    [Fact]
    public void PolicyGraphSurvivesSerializationWithItsSharedData()
    {
        XSetData data = new XSetData { NodeID = 2 };
        Policy policy = NewPolicy(data);
        policy.AddCoverage();
        policy.AddForm();
        OperationDescription operation = ContractDescription.GetContract(typeof(IPolicies)).Operations.Find("GetPolicy");
        XmlObjectSerializer serializer = new ReferencePreservingDataContractSerializerOperationBehavior(operation)
            .CreateSerializer(typeof(object[]), "Graph", "http://services.example", new List<Type> { typeof(Policy), typeof(XSetData) });

        MemoryStream stream = new MemoryStream();
        // Writing the data and the policy in one array lets the serializer keep their shared
        // references. After reading, the policy and every table point at the same XSetData copy.
        serializer.WriteObject(stream, new object[] { data, policy });
        stream.Position = 0;
        object[] graph = (object[])serializer.ReadObject(stream);
        XSetData dataCopy = (XSetData)graph[0];
        Policy copy = (Policy)graph[1];

        Assert.Single(copy.GetCoverages());
        Assert.Single(copy.GetForms());
        Assert.Same(dataCopy, dataCopy.GetTable<CoverageRow>().XSetData);
        Assert.Same(dataCopy, dataCopy.GetTable<FormRow>().XSetData);
        copy.AddCoverage();
        // Five rows already exist (policy info, coverage group, coverage, form group, form), so a
        // coverage added to the copy gets 200006. This shows the id counter came through the round
        // trip.
        Assert.Equal(200006, dataCopy.GetTable<CoverageRow>()[1].XSetID);
    }
}
