-- PowerBIv2: the tables that Form1 reads.
CREATE TABLE VB_Planner_Plans (plan_id nvarchar(255), title_plan nvarchar(255));
CREATE TABLE VB_Planner_Buckets (id nvarchar(255), name nvarchar(255));
CREATE TABLE VB_Usuarios_Azure (id nvarchar(255), mail nvarchar(255));
CREATE TABLE VB_Planner_Tasks (
    id_Task nvarchar(255),
    planid nvarchar(255),
    bucketid nvarchar(255),
    title nvarchar(255),
    user_resp nvarchar(255),
    user_resp_name nvarchar(255),
    creator_name nvarchar(255),
    priority int,
    createdDateTime datetime,
    startDateTime datetime,
    dueDateTime datetime,
    completedDateTime datetime
);
