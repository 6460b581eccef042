-- ===== The programs that the policy engine runs from the server's folder: agency database =====
-- Serves Programs/ClaimXMLImporter (the ACORD XML claim import that 009 CPolicy.LaunchImportXMLClaimFile
-- runs). ImportAL3, AcordXMLImporter and GARRATIXPolicySummary work through the procedures of the policy area.

-- One claim of a carrier's claim file, on the policy it names: the entity's policy of the number (any
-- entity's when none is given) written by a company of the group (of the NAIC code, when given), its
-- latest term. The claim is the policy's claim of the company's claim number, updated; else a new claim
-- of the policy's current version, numbered as the next claim code. Returns the claim, its code and the
-- policy version and company; no row when no policy has the number.
CREATE PROCEDURE sPOL_ImportClaim
    @EntityID int,
    @CompanyGroupProfileID int,
    @NAICCd varchar(10),
    @PolicyNo varchar(25),
    @CoClaimCode varchar(25),
    @LossDt datetime,
    @ReportDt datetime,
    @LossDesc varchar(255),
    @Status varchar(20)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @PolicyID int, @PolTrackingID int, @CompanyNAICID int, @PolClaimID int, @ClaimCode varchar(25)
    SELECT TOP 1 @PolicyID = P.PolicyID, @PolTrackingID = P.PolTrackingID, @CompanyNAICID = P.CompanyNAICID
    FROM Policy P JOIN CompanyNAIC N ON N.CompanyNAICID = P.CompanyNAICID JOIN CompanyGroup G ON G.CompanyGroupID = N.CompanyGroupID
    WHERE P.PolicyNo = @PolicyNo AND G.ProfileID = @CompanyGroupProfileID AND P.DeletedInd = 0
      AND (ISNULL(@EntityID, 0) = 0 OR P.EntityID = @EntityID) AND (ISNULL(@NAICCd, '') = '' OR N.NAICCode = @NAICCd)
    ORDER BY P.EffDt DESC, P.PolicyID DESC
    IF @PolicyID IS NULL RETURN
    SELECT @PolClaimID = K.PolClaimID, @ClaimCode = K.ClaimCode
    FROM PolClaim K JOIN PolTracking T ON T.PolTrackingID = K.PolTrackingID
    WHERE T.PolicyID = @PolicyID AND K.CoClaimCode = @CoClaimCode
    IF @PolClaimID IS NULL
    BEGIN
        SELECT @ClaimCode = CAST(ISNULL(MAX(CAST(ClaimCode AS int)), 0) + 1 AS varchar(25)) FROM PolClaim WHERE ISNUMERIC(ClaimCode) = 1
        INSERT INTO PolClaim (PolTrackingID, ClaimCode, CoClaimCode, Status, LossDt, LossDesc, ReportDt)
        VALUES (@PolTrackingID, @ClaimCode, @CoClaimCode, @Status, @LossDt, @LossDesc, @ReportDt)
        SET @PolClaimID = SCOPE_IDENTITY()
    END
    ELSE
        UPDATE PolClaim SET Status = @Status, LossDt = @LossDt, LossDesc = @LossDesc, ReportDt = @ReportDt WHERE PolClaimID = @PolClaimID
    SELECT @PolClaimID AS PolClaimID, @ClaimCode AS ClaimCode, @PolTrackingID AS PolTrackingID, @CompanyNAICID AS CompanyNAICID
END
GO
