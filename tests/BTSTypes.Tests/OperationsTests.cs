/*
 * Exercises repository operations against a local WSG stub. A successful operation goes out as a
 * POST that creates a new instance of the operation class, and its result is read from the related
 * response instance in the created answer. An error body from the server surfaces as a WSGSharp
 * Error carrying the error id, the message and the additional data. A per-item error inside an
 * otherwise successful answer is thrown when the returned sequence is enumerated. ServerUrlAnswer
 * is shared with the routing tests.
 */
using System;
using System.Linq;
using Newtonsoft.Json.Linq;
using WSGSharp;
using LocalWsg;
using Xunit;

namespace BTSTypes.Tests
{
    public class OperationsTests
    {
        /// <summary>
        /// Builds the created answer for GetServerUrlByProject, with the URL in ServiceHostUrl of
        /// the instance related through GetServerUrlByProject_Resp. The url is concatenated
        /// unescaped, so a quote or backslash in it would break the JSON.
        /// </summary>
        internal static string ServerUrlAnswer(string url) =>
            @"{""changedInstance"":{""change"":""Created"",""instanceAfterChange"":{""instanceId"":""op1"",""schemaName"":""BtsSchema"",""className"":""GetServerUrlByProject"",""properties"":{},
              ""relationshipInstances"":[{""className"":""GetServerUrlByProject_Resp"",""direction"":""forward"",""relatedInstance"":
                {""instanceId"":""r1"",""schemaName"":""BtsSchema"",""className"":""GetServerUrlByProjectResp"",""properties"":{""ServiceHostUrl"":""" + url + @"""}}}]}}}";

        [Fact]
        public void AnOperationPostsItsRequestAndReadsTheAnswer()
        {
            // Respond maps each received request to a (status, body) pair, and 201 fits a create
            // answer.
            using (var server = new LocalWsgServer { Respond = r => Tuple.Create(201, ServerUrlAnswer("https://eu.pwdm.local/")) })
            {
                // The project Guid string is both the repository id given by NewRepository and the
                // RepositoryId argument of the operation.
                var url = RepositoryTests.NewRepository(server).Operations.GetServerlUrlByProject(RepositoryTests.ProjectId.ToString(), RepositoryTests.Token);

                Assert.Equal("https://eu.pwdm.local/", url);
                var request = server.Requests.Single();
                Assert.Equal("POST", request.Method);
                // The path is version, repository id, schema and operation class, and Single also
                // proves that no other request was made.
                Assert.Equal("/v2.4/Repositories/" + RepositoryTests.ProjectId + "/BtsSchema/GetServerUrlByProject", request.Url);
                var instance = JObject.Parse(request.Body)["instance"];
                Assert.Equal("new", (string)instance["changeState"]);
                Assert.Equal(RepositoryTests.ProjectId.ToString(), (string)instance["properties"]["RepositoryId"]);
            }
        }

        [Fact]
        public void AServerErrorOfAnOperationIsThrownAsTheWsgError()
        {
            using (var server = new LocalWsgServer
            {
                Respond = r => Tuple.Create(409, @"{""errorId"":""PwdmError"",""errorMessage"":""Project is disabled"",""errorDescription"":""Enable the project first"",""additionalData"":{""pwdmError"":1042,""logId"":""log-7""}}")
            })
            {
                // A 409 status with an error JSON body becomes a thrown Error instead of a
                // returned URL.
                var error = Assert.Throws<Error>(() => RepositoryTests.NewRepository(server).Operations.GetServerlUrlByProject(RepositoryTests.ProjectId.ToString(), RepositoryTests.Token));

                Assert.Equal("PwdmError", error.ErrorId);
                Assert.Equal("Project is disabled", error.Message);
                // GetErrorId and GetLogId return the pwdmError and logId values that came in
                // additionalData.
                Assert.Equal(1042, error.GetErrorId());
                Assert.Equal("log-7", error.GetLogId());
            }
        }

        [Fact]
        public void AParticipantThatTheServerRejectsIsThrownAsItsError()
        {
            using (var server = new LocalWsgServer
            {
                Respond = r => Tuple.Create(201, @"{""changedInstance"":{""change"":""Created"",""instanceAfterChange"":{""instanceId"":""op1"",""schemaName"":""BtsSchema"",""className"":""CreateProjParticipants"",""properties"":{},
                  ""relationshipInstances"":[{""className"":""CreateProjParticipants_Resp"",""direction"":""forward"",""relatedInstance"":
                    {""instanceId"":""r1"",""schemaName"":""BtsSchema"",""className"":""CreateProjParticipantsResp"",""properties"":{""Responses"":[
                      {""Request"":{""Id"":0},""Error"":""No account for ann@example.test""}]}}}]}}}")
            })
            {
                var participants = RepositoryTests.NewRepository(server).Operations.CreateProjectParticipants(RepositoryTests.ProjectId.ToString(),
                    new[] { new Operations.ProjectParticipantToCreate { Email = "ann@example.test" } }, false, RepositoryTests.Token);

                // The CreateProjectParticipants call returns without throwing. The participant's
                // Error text is thrown only when ToList enumerates the result, so only the
                // enumeration sits inside Assert.Throws.
                Assert.Equal("No account for ann@example.test", Assert.Throws<Error>(() => participants.ToList()).Message);
            }
        }
    }
}
