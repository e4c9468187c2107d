-- The records system's code master: the only table the patch touches.
create table mst_b_cd (
    mst_grp_cd text not null,
    mst_b_cd text not null,
    mst_b_nm text,
    sort_no integer,
    cre_tm timestamp,
    upd_tm timestamp,
    primary key (mst_grp_cd, mst_b_cd)
);
